' Lets the user pick SQL Server or SQLite and build the database connection string, then hands it
' back to the caller. ShowSetDialogInfo seeds m_sConnString and m_iConnType, and Load fills the
' fields from them or from a default local SQLEXPRESS string. SetVisibleDatabaseType then shows
' the group box for the chosen type and rebuilds the string. The builders write the full string,
' password included, to txtDbConnectionString.Tag and a copy passed through HideDBPassword to its
' Text, so Tag is the value to use. m_bLoading stops the combo and list change handlers from
' running until Load has finished.
Imports System.Data.Common
Imports System.Runtime.InteropServices
Imports Ralvaria.DatabaseSync
Imports Ralvaria.DatabaseSync.cStartupImportData
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Forms
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.modSQLServerHelpers

Public Class frmDBInfo

    Private Property txtDriver As Object

    Private Const SQL_MAX_DSN_LENGTH As Long = 32
    Private Const SQL_MAX_DESC_LENGTH As Long = 128
    Private Const SQL_SUCCESS As Long = 0
    Private Const SQL_FETCH_NEXT As Long = 1
    Private Const SQL_NULL_HANDLE As Long = 0
    Private Const SQL_HANDLE_ENV As Long = 1
    Private Const SQL_ATTR_ODBC_VERSION As Long = 200
    Private Const SQL_OV_ODBC3 As Long = 3
    Private Const SQL_IS_INTEGER As Long = -6

    ''' <summary>
    ''' Entry points in the ODBC driver manager, odbc32.dll; SQLDataSources returns one configured
    ''' data source name and description per call, in the direction given.
    ''' </summary>
    Public Declare Function SQLDataSources Lib "odbc32.dll" (ByVal EnvironmentHandle As Integer, ByVal Direction As Short, ByVal ServerName As String, ByVal BufferLength1 As Short, ByRef NameLength1Ptr As Short, ByVal Description As String, ByVal BufferLength2 As Short, ByRef NameLength2Ptr As Short) As Short
    Private Declare Function SQLAllocEnv Lib "odbc32.dll" (ByRef hEnv As Long) As Long
    Private Declare Function SQLAllocHandle Lib "odbc32.dll" (ByVal HandleType As Integer, ByVal InputHandle As Long, ByRef OutputHandlePtr As Long) As Long
    Private Declare Function SQLSetEnvAttr Lib "odbc32.dll" (ByVal EnvironmentHandle As Long, ByVal dwAttribute As Long, ByVal ValuePtr As Long, ByVal StringLen As Long) As Long
    Private Declare Function SQLFreeHandle Lib "odbc32.dll" (ByVal HandleType As Integer, ByVal Handle As Long) As Long

    ''' <summary>
    ''' Call this instead of ShowDialog, because the fields it sets must be in place before Load
    ''' runs. Only on OK are both ByRef arguments overwritten, with Tag and the ID of the selected
    ''' combo entry; on any other result the caller's values stay as they were.
    ''' </summary>
    Public Function ShowSetDialogInfo(ByRef sConnString As String, ByRef iConnType As DB_TYPES) As DialogResult
        m_iConnType = iConnType
        m_sConnString = sConnString
        Dim dlgRes As DialogResult = Me.ShowDialog()
        If dlgRes = DialogResult.OK Then
            ' Tag is read rather than Text because Text holds the masked form produced by
            ' HideDBPassword.
            sConnString = txtDbConnectionString.Tag
            Dim wrapper As ItemWithID = cboDBType.SelectedItem
            iConnType = wrapper.ID
        End If

        Return dlgRes
    End Function

    ''' <summary>
    ''' Does nothing for an empty string or for types other than ODBC and SQLite. For ODBC, a Driver
    ''' value that parses as "{X}" has its braces stripped, giving "X".
    ''' </summary>
    Private Sub ParseConnTypeAndConnectionString()
        If String.IsNullOrEmpty(m_sConnString) Then Return
        If m_iConnType = DB_TYPES.ODBC Then
            If txtDriver IsNot Nothing Then
                txtDriver.Text = ParseConnectionString(m_sConnString, "Driver=").Replace("{", "").Replace("}", "")
            End If
        ElseIf m_iConnType = DB_TYPES.SQLITE Then
            txtSQLiteLocation.Text = ParseConnectionString(m_sConnString, "Data Source=")
        End If
    End Sub

    ''' <summary>
    ''' Starts True and is cleared as the last step of Load.
    ''' </summary>
    Dim m_bLoading As Boolean = True
    Private Sub frmDBInfo_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        btnCreateSQLServerDb.Visible = True

        cboDBType.Items.Clear()
        cboDBType.Items.Add(New ItemWithID("SQL Server", DB_TYPES.SQLSERVER))
        cboDBType.Items.Add(New ItemWithID("SQLite Database", DB_TYPES.SQLITE))


        ParseConnTypeAndConnectionString()

        ' A stored string is reused only when both the type and the string are present; otherwise
        ' a SQL Server default is built for (local)\SQLEXPRESS, database XPressEntry, with the
        ' integrated-security flag True and no port or credentials.
        If m_iConnType <> DB_TYPES.UNSPECIFIED AndAlso m_sConnString <> "" Then
            txtDbConnectionString.Tag = m_sConnString
            txtDbConnectionString.Text = cStartupImportData.HideDBPassword(m_sConnString)
            ItemWithID.SetComboEntry(cboDBType, m_iConnType, False)
        Else
            ' m_sConnString stays empty on this path, so SetVisibleDatabaseType later parses
            ' nothing and skips listing the server's databases.
            m_iConnType = DB_TYPES.SQLSERVER
            Dim sConnection As String = BuildSQLServerConnectionString("(local)", "SQLEXPRESS", "", "XPressEntry", True, "", "")
            txtDbConnectionString.Tag = sConnection
            txtDbConnectionString.Text = cStartupImportData.HideDBPassword(sConnection)
            ItemWithID.SetComboEntry(cboDBType, m_iConnType, False)
            grbSQLite.Visible = True
        End If

        ' Cuts the file path out of the string: "Data Source=C:\x.db3;" becomes "C:\x.db3;", the
        ' first ';' is at index 8, leaving "C:\x.db3". When there is no ';' (index -1), or it is
        ' the first character, every ';' is removed instead. Setting the text fires TextChanged,
        ' which m_bLoading does not guard, so the SQLite string in Tag is rebuilt here.
        If m_iConnType = DB_TYPES.SQLITE AndAlso Not String.IsNullOrEmpty(m_sConnString) Then
            Dim sLocation = m_sConnString.Replace("Data Source=", "")
            Dim iIndexLoc = sLocation.IndexOf(";")
            If iIndexLoc < 1 Then
                sLocation = sLocation.Replace(";", "")
            Else
                sLocation = sLocation.Substring(0, iIndexLoc)
            End If
            txtSQLiteLocation.Text = sLocation
        End If
        ' Runs after the fields are filled, so the panel it shows can build from them.
        SetVisibleDatabaseType()
        m_bLoading = False
    End Sub

    ''' <summary>
    ''' Hides both panels and then shows the one for the selected type. For SQL Server, the chosen
    ''' path depends on m_iConnType, the type the dialog opened with, not on the current selection.
    ''' When that was SQLite, empty fields get defaults and the string is built from the controls.
    ''' Otherwise the stored string is parsed into the controls.
    ''' </summary>
    Private Sub SetVisibleDatabaseType()
        grbSQLite.Hide()
        grbSQLServer.Hide()

        Dim wrapper As ItemWithID = cboDBType.SelectedItem
        If wrapper.ID IsNot Nothing Then
            If wrapper.ID = DB_TYPES.SQLITE Then
                grbSQLite.Show()
                BuildSQLiteConnectionString()

            ElseIf wrapper.ID = DB_TYPES.SQLSERVER Then
                grbSQLServer.Show()
                ' Gives the SQL Server panel the SQLite panel's position and size, so both appear
                ' in the same place.
                grbSQLServer.Bounds = grbSQLite.Bounds

                Dim sDBName As String = "XPressEntry"
                Dim bIntegrated As Boolean = True
                If m_iConnType = DB_TYPES.SQLITE Then
                    If String.IsNullOrWhiteSpace(txtServerName.Text) Then
                        txtServerName.Text = "(local)"
                    End If
                    If String.IsNullOrWhiteSpace(txtServerInstance.Text) Then
                        txtServerInstance.Text = "SQLEXPRESS"
                    End If
                    If String.IsNullOrWhiteSpace(txtServerPort.Text) Then
                        txtServerPort.Text = ""
                    End If
                    If String.IsNullOrWhiteSpace(txtUsername.Text) Then
                        txtUsername.Text = ""
                    End If
                    If String.IsNullOrWhiteSpace(txtPassword.Text) Then
                        txtPassword.Text = ""
                    End If

                    If cboAuthentication.SelectedIndex < 0 Then
                        cboAuthentication.SelectedIndex = 0
                    End If

                    If lstDBNames.SelectedIndex >= 0 Then
                        sDBName = CStr(lstDBNames.Items.Item(lstDBNames.SelectedIndex))
                        txtDatabaseName.Text = sDBName
                    End If
                    SetSQLServerConnString()

                Else
                    If String.IsNullOrEmpty(txtDatabaseName.Text) Then txtDatabaseName.Text = "XPressEntry"
                    ' The control texts and bIntegrated are handed to the parser to receive the
                    ' server, instance, port, database and credentials. bIntegrated then selects
                    ' authentication entry 0, which this form treats as integrated security, or
                    ' entry 1.
                    ParseSQLServerConnectionString(m_sConnString,
                                                   txtServerName.Text,
                                                   txtServerInstance.Text,
                                                   txtServerPort.Text,
                                                   txtDatabaseName.Text,
                                                   bIntegrated,
                                                   txtUsername.Text,
                                                   txtPassword.Text)

                    sDBName = txtDatabaseName.Text
                    If bIntegrated Then
                        cboAuthentication.SelectedIndex = 0
                    Else
                        cboAuthentication.SelectedIndex = 1
                    End If

                    ' The server is only queried when a string was supplied, so a new default
                    ' setup does not try to connect while the form opens.
                    If m_sConnString <> "" Then
                        PopulateSQLServerDatabases(sDBName)
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub ShowError(sError As String)
        MsgBox(sError)
    End Sub

    ''' <summary>
    ''' Connects to the server with an empty database name and lists every database except master,
    ''' tempdb, model and msdb, sorted by name. A null table means the query failed and its error is
    ''' shown; an empty table shows "No Databases Found". If sDBName is given, the first entry equal
    ''' to it is selected, and outside Load that selection rebuilds the connection string.
    ''' </summary>
    Private Sub PopulateSQLServerDatabases(sDBName As String)
        lstDBNames.Items.Clear()

        Dim sConn As String = modDatabase.BuildSQLServerConnectionString(txtServerName.Text, _
                                            txtServerInstance.Text, _
                                            txtServerPort.Text, _
                                            "", (cboAuthentication.SelectedIndex = 0), txtUsername.Text, txtPassword.Text)

        ' The three-second timeout makes an unreachable server fail quickly instead of blocking
        ' the dialog for the default wait.
        Dim tmpDB As New cDb(sConn & ";Connection Timeout=3", "System.Data.SqlClient")
        Dim sError As String = ""
        Dim dt As DataTable = tmpDB.GetDataTableBySQL("select * from sys.databases WHERE name NOT IN ('master', 'tempdb', 'model', 'msdb') ORDER BY NAME;", Nothing, Nothing, sError)
        If dt Is Nothing Then
            ShowError(sError)
            Exit Sub
        End If

        If dt.Rows.Count = 0 Then
            ShowError("No Databases Found")
            Exit Sub
        End If
        For Each dr As DataRow In dt.Rows
            lstDBNames.Items.Add(NullToString(dr("name"), ""))
        Next
        If sDBName <> "" Then
            For i As Integer = 0 To lstDBNames.Items.Count - 1
                If lstDBNames.Items.Item(i) = sDBName Then
                    lstDBNames.SelectedIndex = i
                    Exit For
                End If
            Next
        End If
    End Sub

    Private Sub cboDBType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboDBType.SelectedIndexChanged
        If m_bLoading Then Return
        SetVisibleDatabaseType()
    End Sub

    ''' <summary>
    ''' Builds from the path alone, so "C:\x.db3" gives "Data Source=C:\x.db3;". Text and Tag are
    ''' identical because there is no password to mask.
    ''' </summary>
    Private Sub BuildSQLiteConnectionString()
        txtDbConnectionString.Text = "Data Source=" + txtSQLiteLocation.Text + ";"
        txtDbConnectionString.Tag = txtDbConnectionString.Text
    End Sub

    Private Sub txtSQLiteLocation_TextChanged(sender As Object, e As EventArgs) Handles txtSQLiteLocation.TextChanged
        BuildSQLiteConnectionString()
    End Sub

    Private m_sConnString As String = ""
    Private m_iConnType As DB_TYPES = DB_TYPES.UNSPECIFIED
    ''' <summary>
    ''' A db_type of -1 means the caller gave none: the dialog's own type is used if known,
    ''' otherwise the global g_iConnType. The result is reported in a message box either way and
    ''' also returned.
    ''' </summary>
    Public Function TryDBConnectionAndReport(sConn As String, Optional db_type As DB_TYPES = -1) As Boolean

        Dim sError As String = ""

        If db_type = -1 Then
            If m_iConnType <> DB_TYPES.UNSPECIFIED Then
                db_type = m_iConnType
            Else
                db_type = g_iConnType
            End If

        Else
            db_type = db_type
        End If

        Dim bRet As Boolean = modDatabase.TryDBConnection(sConn, sError, db_type)
        If Not bRet Then
            MsgBox(sError, MsgBoxStyle.OkOnly, "Database Connection Error")
            Return bRet
        End If

        MsgBox("Connection Success", MsgBoxStyle.OkOnly, "Database Connection Valid")
        Return bRet
    End Function

    ''' <summary>
    ''' CheckFileExists is False so a path for a file that does not exist yet can be chosen. Setting
    ''' the location fires TextChanged, which updates Tag before the test on the next line reads it.
    ''' </summary>
    Private Sub btnOpenSQLite_Click(sender As Object, e As EventArgs) Handles btnOpenSQLite.Click
        OpenFileDialog1.FileName = "xpress_entry.db3"
        OpenFileDialog1.Filter = "SQLite Database (*.DB3)|*.db3| All files (*.*)|*.*"
        OpenFileDialog1.CheckFileExists = False
        OpenFileDialog1.InitialDirectory = g_sPathData
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            If OpenFileDialog1.FileName <> "" Then
                txtSQLiteLocation.Text = OpenFileDialog1.FileName
                TryDBConnectionAndReport(txtDbConnectionString.Tag, DB_TYPES.SQLITE)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Setting DialogResult on a modal form closes it, and ShowDialog in ShowSetDialogInfo returns
    ''' OK.
    ''' </summary>
    Private Sub btnFinished_Click(sender As Object, e As EventArgs) Handles btnFinished.Click
        DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' For SQL Server the string is rebuilt from the controls first, so unsaved edits are tested.
    ''' The SQLite string is already current through TextChanged.
    ''' </summary>
    Private Sub btnTestConnection_Click(sender As Object, e As EventArgs) Handles btnTestConnection.Click
        Dim wrapper As ItemWithID = cboDBType.SelectedItem
        If wrapper IsNot Nothing Then
            If wrapper.ID = DB_TYPES.SQLSERVER Then
                SetSQLServerConnString()
            End If
        End If
        TryDBConnectionAndReport(txtDbConnectionString.Tag, wrapper.ID)
    End Sub

    ''' <summary>
    ''' TryToOpenNewDBFile returns the new connection string, or "" with the reason in sError. On
    ''' success the location box is updated, which rebuilds Tag. The connection is also added to the
    ''' recent list, the settings are saved and the string becomes the global one.
    ''' </summary>
    Private Sub btnCreateNewSQLite_Click(sender As Object, e As EventArgs) Handles btnCreateNewSQLite.Click
        Dim sDbConnection As String = ""
        Dim sError As String = ""
        Dim dbType As DB_TYPES = DB_TYPES.SQLITE
        sDbConnection = TryToOpenNewDBFile(OpenFileDialog1, dbType, sError)
        If sDbConnection <> "" Then
            txtSQLiteLocation.Text = OpenFileDialog1.FileName
            AddConnectionToRecentDBList(sDbConnection, dbType)
            My.Settings.Save()
            SetGlobalConnString(sDbConnection, dbType)
        Else
            MsgBox(GetLocalizedResource("frmDBInfo_99_Could_not_create_database_in_this_location_") & sError)
        End If
    End Sub

    Private Sub btnDefaultSQLiteDB_Click(sender As Object, e As EventArgs) Handles btnDefaultSQLiteDB.Click
        ' Joins the file name without doubling the separator when g_sPathData already ends in '\'. For example,
        ' "C:\Data\" becomes "C:\Data\xpress_entry.db3".
        txtSQLiteLocation.Text = System.IO.Path.Combine(g_sPathData, "xpress_entry.db3")
        ' Tag has already been rebuilt by the TextChanged the line above fired, so the default
        ' path is what gets tested.
        TryDBConnectionAndReport(txtDbConnectionString.Tag, DB_TYPES.SQLITE)
    End Sub

    Private Sub cboServiceType_SelectedIndexChanged(sender As Object, e As EventArgs)
        If m_bLoading Then Return
        SetVisibleDatabaseType()
    End Sub

    ''' <summary>
    ''' A database name is required. The trusted flag is taken from the authentication combo's
    ''' display text, not its index. On success the new string is stored in m_sConnString and Tag,
    ''' and the list is reloaded with the new database selected. sError is also appended to the
    ''' success message.
    ''' </summary>
    Private Sub btnCreateSQLServerDb_Click(sender As Object, e As EventArgs) Handles btnCreateSQLServerDb.Click
        Dim sError As String = ""
        If String.IsNullOrEmpty(txtDatabaseName.Text) Then
            sError = "Must Specify a Database Name"
            MsgBox("Error Connecting: " + sError)
            Exit Sub
        End If

        Dim bTrusted As Boolean = CBool(IIf(cboAuthentication.Text = "Windows Authentication", True, False))
        Dim bCreated = CreateSQLServerDatabaseFromSQLite(txtServerName.Text,
                                                         txtServerInstance.Text, txtServerPort.Text, txtDatabaseName.Text, bTrusted,
                                                         txtUsername.Text, txtPassword.Text, sError)
        CreateTableStatementsSQLite()
        If bCreated Then
            m_sConnString = BuildSQLServerConnectionString(txtServerName.Text,
                                                         txtServerInstance.Text, txtServerPort.Text, txtDatabaseName.Text, bTrusted,
                                                         txtUsername.Text, txtPassword.Text)
            MsgBox("Successfully created database! " + sError)
            PopulateSQLServerDatabases(txtDatabaseName.Text)
            txtDbConnectionString.Tag = m_sConnString
            txtDbConnectionString.Text = cStartupImportData.HideDBPassword(m_sConnString)
        Else
            MsgBox("Error: " + sError)
        End If

    End Sub

    ''' <summary>
    ''' Outside Load, picking a database rebuilds the SQL Server string at once.
    ''' </summary>
    Private Sub lstDBNames_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstDBNames.SelectedIndexChanged
        If m_bLoading Then Return
        SetSQLServerConnString()
    End Sub

    ''' <summary>
    ''' The database name comes only from the list selection; with nothing selected the string is
    ''' built with an empty database name, whatever txtDatabaseName holds. Entry 0 of the
    ''' authentication combo maps to the integrated-security flag.
    ''' </summary>
    Private Sub SetSQLServerConnString()
        Dim sDBName As String = ""
        If lstDBNames.SelectedIndex >= 0 Then
            sDBName = CStr(lstDBNames.Items.Item(lstDBNames.SelectedIndex))
            txtDatabaseName.Text = sDBName
        End If

        Dim sSQLServerConn = modDatabase.BuildSQLServerConnectionString(txtServerName.Text,
                                                                        txtServerInstance.Text, txtServerPort.Text, sDBName,
                                                                        (cboAuthentication.SelectedIndex = 0),
                                                                        txtUsername.Text, txtPassword.Text)

        txtDbConnectionString.Tag = sSQLServerConn
        txtDbConnectionString.Text = cStartupImportData.HideDBPassword(sSQLServerConn)

    End Sub

    ''' <summary>
    ''' Builds the string from the current controls first, then lists the server's databases with no
    ''' name to preselect.
    ''' </summary>
    Private Sub btnUseSQLServer_Click(sender As Object, e As EventArgs) Handles btnLoadServerDatabases.Click
        SetSQLServerConnString()
        PopulateSQLServerDatabases("")
    End Sub

    ''' <summary>
    ''' Entry 0 is the integrated-security choice, which takes no user name or password, so those
    ''' boxes are disabled for it.
    ''' </summary>
    Private Sub cboAuthentication_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboAuthentication.SelectedIndexChanged
        If cboAuthentication.SelectedIndex = 0 Then
            txtUsername.Enabled = False
            txtPassword.Enabled = False
        Else
            txtUsername.Enabled = True
            txtPassword.Enabled = True
        End If
    End Sub

    Private Sub GroupBox1_Enter(sender As Object, e As EventArgs) Handles GroupBox1.Enter

    End Sub

End Class
