Imports System.Data.Common
Imports System.Windows.Forms
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Namespace DatabaseSync

    ''' <summary>The program's global database (connection string and type) and the helpers that run on it.</summary>
    Public Module modDatabase

        Public Enum DB_TYPES
            ''' <summary>
            ''' GlobalDb and the wrappers read UNSPECIFIED as "use g_iConnType".
            ''' </summary>
            UNSPECIFIED = -1
            SQLITE = 0
            ODBC = 1
            OLEDB = 2
            MYSQL = 3
            SQLSERVER = 4
            POSTGRESQL = 5
        End Enum

        Public Delegate Sub SplashLogDelegate(sMsg As String, bSplash As Boolean)
        Public Delegate Function CreateDatabaseTablesDelegate(ByRef sErr As String, usd As SplashLogDelegate) As Boolean

        ''' <summary>
        ''' The connection string used whenever a helper is given none; see GlobalDb.
        ''' </summary>
        Public g_sConn As String = ""
        Public g_iConnType As DB_TYPES = DB_TYPES.UNSPECIFIED
        Public g_sPathData As String = ""
        Public g_LicenseData As Object = Nothing
        ' SQLite PRAGMA journal_mode / locking_mode / synchronous for every connection cDb opens ("" leaves the default).
        Public g_sSQLiteDBJournalMode As String = ""
        Public g_sSQLiteDBLockingMode As String = ""
        Public g_sSQLiteDBSynchronousMode As String = ""
        ''' <summary>
        ''' When set, AddToAppSpecificDatabaseLog sends messages here instead of to DatabaseLogger.
        ''' </summary>
        Public m_writeLogDelegate As WriteLogDelegate = Nothing
        ' Table name -> column list of its CREATE TABLE (SQLite dialect) and its version; filled by the programs.
        Public g_htTableCreateStatements As New Hashtable
        ''' <summary>
        ''' Versions are read through NullToInteger with default 0, so a table missing here counts
        ''' as version 0.
        ''' </summary>
        Public g_htTableVersions As New Hashtable
        ' Binary columns, written as base64 text when exported.
        Public alBase64Fields As New ArrayList({"picture", "thumbnail", "tiny", "id_image", "id_scan", "fp1", "fp2", "header_image", "image", "template", "raw_data", "logo_file", "logo"})

        ''' <summary>
        ''' No cDb is cached, so every later GlobalDb call sees the new values at once.
        ''' </summary>
        Public Sub SetGlobalConnString(sConn As String, iConnType As DB_TYPES)
            g_sConn = sConn
            g_iConnType = iConnType
        End Sub

        ''' <summary>Lets the user pick a place for a new SQLite database file and creates it; its connection string, or "" with sErr set.</summary>
        Public Function TryToOpenNewDBFile(dlg As FileDialog, ByRef iType As DB_TYPES, ByRef sErr As String) As String
            ' Turned off so the user can type the name of a file that does not yet exist.
            dlg.CheckFileExists = False
            dlg.Filter = "SQLite Database (*.db3)|*.db3|All files (*.*)|*.*"
            dlg.FileName = cDb.GetDefaultDBName()
            If dlg.ShowDialog() <> DialogResult.OK Then
                sErr = "No file chosen."
                Return ""
            End If
            Dim sConn As String = "Data Source=" & dlg.FileName & ";"
            ' TestConnection fills sErr when the file cannot be opened. iType is set only on
            ' success, so a failed or cancelled attempt leaves the caller's type unchanged.
            If Not GlobalDb(sConn, DB_TYPES.SQLITE).TestConnection(sErr) Then Return ""
            iType = DB_TYPES.SQLITE
            Return sConn
        End Function

        ''' <summary>Creates the database on the SQL Server (when missing) and in it the program's tables (g_htTableCreateStatements).</summary>
        Public Function CreateSQLServerDatabaseFromSQLite(sServer As String, sInstance As String, sPort As String, sDatabase As String, bTrusted As Boolean, sUser As String, sPassword As String, ByRef sErr As String) As Boolean
            ' Connects to master first, because the target database may not exist yet.
            Dim dbMaster As New cDb(cDb.BuildSQLServerConnectionString(sServer, sInstance, sPort, "master", bTrusted, sUser, sPassword), cDb.GetDbConnNameType(DB_TYPES.SQLSERVER))
            ' The name goes to DB_ID as a parameter, but CREATE DATABASE takes no parameter, so it
            ' is quoted into the text. "]" is doubled for the bracketed identifier and "'" for the
            ' EXEC string literal, so a]b'c becomes [a]]b''c]. A negative result means the command
            ' failed.
            If dbMaster.ExecuteNonQuery("IF DB_ID(@name) IS NULL EXEC('CREATE DATABASE [" & sDatabase.Replace("]", "]]").Replace("'", "''") & "]')", {dbMaster.NewDbParameter("name", DbType.String, sDatabase)}, sErr) < 0 Then Return False
            Dim db As New cDb(cDb.BuildSQLServerConnectionString(sServer, sInstance, sPort, sDatabase, bTrusted, sUser, sPassword), cDb.GetDbConnNameType(DB_TYPES.SQLSERVER))
            ' Hashtable order is unspecified, so tables are created in no set order. The first
            ' failure returns False and leaves the tables created so far in place.
            For Each sTable As String In g_htTableCreateStatements.Keys
                If Not db.CreateTableIfNecessary(sTable, g_htTableCreateStatements(sTable), NullToInteger(g_htTableVersions(sTable), 0), sErr) Then Return False
            Next
            Return True
        End Function

        Public Sub SetGlobalLicenseData(oData As Object)
            g_LicenseData = oData
        End Sub

        ' The global database as a cDb; a type of -1 takes g_iConnType.
        Public Function GlobalDb(Optional sConn As String = Nothing, Optional iType As DB_TYPES = DB_TYPES.UNSPECIFIED) As cDb
            If iType = DB_TYPES.UNSPECIFIED Then iType = g_iConnType
            ' An empty or Nothing sConn falls back to g_sConn. A fresh cDb is built on every call,
            ' so the globals are read at call time.
            Return New cDb(If(String.IsNullOrEmpty(sConn), g_sConn, sConn), cDb.GetDbConnNameType(iType))
        End Function

        ''' <summary>Logs through the delegate the program registered, else to the database log.</summary>
        Public Sub AddToAppSpecificDatabaseLog(sMsg As String, iType As LOG_TYPE, iSource As LOG_SOURCE)
            If m_writeLogDelegate IsNot Nothing Then
                m_writeLogDelegate(sMsg, iType, iSource)
            Else
                DatabaseLogger.AddToDatabaseLog(sMsg, iType, iSource)
            End If
        End Sub

        ''' <summary>The current UTC time, as written to created_at/updated_at columns.</summary>
        Public Function UtcNowForDBInsert() As DateTime
            ' UTC, not local time, so stored stamps do not depend on the machine's time zone.
            Return DateTime.UtcNow
        End Function

        Public Function NullToLong(o As Object, Optional lDefault As Long = 0) As Long
            ' Nothing and DBNull give the default, and so does any value CLng cannot convert
            ' (non-numeric text or out of range). CLng rounds halves to even: 2.5 gives 2, 3.5
            ' gives 4.
            If o Is Nothing OrElse IsDBNull(o) Then Return lDefault
            Try
                Return CLng(o)
            Catch ex As Exception
                Return lDefault
            End Try
        End Function

        Public Function NewDBConnection(sConn As String, Optional iType As DB_TYPES = DB_TYPES.UNSPECIFIED) As DbConnection
            ' Callers open the connection themselves, as executeDbSubroutine does right after this
            ' call.
            Return GlobalDb(sConn, iType).CreateDbConnection()
        End Function

        ''' <summary>Opens a connection to sConn; False with sErr set when it fails.</summary>
        Public Function TryDBConnection(sConn As String, ByRef sErr As String, Optional iType As DB_TYPES = DB_TYPES.UNSPECIFIED) As Boolean
            Return GlobalDb(sConn, iType).TestConnection(sErr)
        End Function

        Public Function BuildSQLServerConnectionString(sServer As String, sInstance As String, sPort As String, sDatabase As String, bWindowsAuth As Boolean, sUser As String, sPassword As String) As String
            Return cDb.BuildSQLServerConnectionString(sServer, sInstance, sPort, sDatabase, bWindowsAuth, sUser, sPassword)
        End Function

        Public Function NewDbCommand(sSQL As String, conn As DbConnection, Optional trans As DbTransaction = Nothing) As DbCommand
            Return GlobalDb().NewDbCommand(sSQL, conn, trans)
        End Function

        Public Function NewDbParameter(sName As String, iType As DbType, Optional oValue As Object = Nothing, Optional iConnType As Integer = DB_TYPES.UNSPECIFIED) As DbParameter
            ' The Integer type is cast back to DB_TYPES, and -1 selects g_iConnType.
            Return GlobalDb(, CType(iConnType, DB_TYPES)).NewDbParameter(sName, iType, oValue)
        End Function

        Public Sub AddNewDBParameter(cmd As DbCommand, sName As String, oValue As Object)
            GlobalDb().AddNewDBParameter(cmd, sName, oValue)
        End Sub

        Public Function NewDbDataAdapter(cmd As DbCommand) As DbDataAdapter
            ' The provider is chosen from the command's actual connection, not from the global
            ' type, so commands on another kind of database get a matching adapter.
            Return GlobalDb(, cDb.ConnType(cmd.Connection)).NewDbDataAdapter(cmd)
        End Function

        Public Function NewDbDataAdapter(sSQL As String, conn As DbConnection, Optional trans As DbTransaction = Nothing) As DbDataAdapter
            Dim db As cDb = GlobalDb(, cDb.ConnType(conn))
            Return db.NewDbDataAdapter(db.NewDbCommand(sSQL, conn, trans))
        End Function

        ''' <summary>sSQL with NOW() replaced by the current UTC time in the dialect of conn (else of g_iConnType); the bare expression for empty sSQL.</summary>
        Public Function SQL_NOW(sSQL As String, conn As DbConnection) As String
            ' The match is case sensitive, so "now()" in lower case is left unchanged. Empty sSQL
            ' goes on to return only the expression.
            If Not String.IsNullOrEmpty(sSQL) AndAlso Not sSQL.Contains("NOW()") Then Return sSQL
            Dim sNow As String
            ' The type of an explicit connection wins over the global type.
            Select Case If(conn Is Nothing, g_iConnType, cDb.ConnType(conn))
                Case DB_TYPES.MYSQL : sNow = "UTC_TIMESTAMP()"
                Case DB_TYPES.POSTGRESQL : sNow = "(now() AT TIME ZONE 'utc')"
                ' %f gives seconds with milliseconds, and RTRIM strips trailing zeros: 05.120
                ' becomes 05.12.
                Case DB_TYPES.SQLITE : sNow = "RTRIM(STRFTIME('%Y-%m-%d %H:%M:%f', 'now'),'0')"
                ' Other types, SQL Server included, get a literal of the client's UTC clock at
                ' call time rather than a server-side function; FFF drops trailing zeros of the
                ' fraction.
                Case Else : sNow = "'" & Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss.FFF") & "'"
            End Select
            If String.IsNullOrEmpty(sSQL) Then Return sNow
            Return sSQL.Replace("NOW()", sNow)
        End Function

        ''' <summary>Program SQL written for SQLite made fit for SQL Server: NOW(), IFNULL and a closing LIMIT n.</summary>
        Public Function ReplaceSQLServerSpecificConstructs(sSQL As String, conn As DbConnection) As String
            ' Only IFNULL( in all upper or all lower case is replaced; mixed case such as IfNull(
            ' passes through.
            sSQL = SQL_NOW(sSQL, conn).Replace("IFNULL(", "ISNULL(").Replace("ifnull(", "ISNULL(")
            ' Only a whole statement that starts with SELECT and ends with LIMIT n (an optional
            ' semicolon allowed) matches. A LIMIT with OFFSET, or with text after it, is left as
            ' is. The lazy middle group keeps everything between SELECT/DISTINCT and LIMIT.
            Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(sSQL, "^\s*SELECT\s+(DISTINCT\s+)?([\s\S]*?)\s+LIMIT\s+(\d+)\s*;?\s*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' For example, "SELECT DISTINCT name FROM t ORDER BY name LIMIT 5;" becomes "SELECT
            ' DISTINCT TOP 5 name FROM t ORDER BY name".
            If m.Success Then sSQL = "SELECT " & m.Groups(1).Value & "TOP " & m.Groups(3).Value & " " & m.Groups(2).Value
            Return sSQL
        End Function

        Public Sub CloseCmdAndConn(cmd As DbCommand, conn As DbConnection)
            ' Either argument may be Nothing.
            If cmd IsNot Nothing Then cmd.Dispose()
            If conn IsNot Nothing Then
                ' Closed before disposal; a connection that is already closed is only disposed.
                If conn.State <> ConnectionState.Closed Then conn.Close()
                conn.Dispose()
            End If
        End Sub

        Public Function SQL_LAST_INSERTED_IDENTITY(Optional conn As DbConnection = Nothing) As String
            Return GlobalDb().SQL_LAST_INSERTED_IDENTITY(conn)
        End Function

        Public Function SQL_LOCALTIME(sField As String) As String
            Return GlobalDb().SQL_LOCALTIME(sField)
        End Function

        ''' <summary>SQL for a user's "last, first mi" name.</summary>
        Public Function GetSQLForFullName() As String
            ' SQL Server joins strings with "+", every other type with "||".
            Dim sCat As String = If(g_iConnType = DB_TYPES.SQLSERVER, " + ", " || ")
            ' For example, last "Smith", first "Ann" and an empty or NULL mi give "Smith, Ann"; an
            ' mi of "B" gives "Smith, Ann B".
            Return "users.last_name" & sCat & "', '" & sCat & "users.first_name" & sCat & "CASE WHEN (users.mi = '' OR users.mi IS NULL) THEN '' ELSE ' '" & sCat & "users.mi END "
        End Function

        Public Function ExecuteNonQuery(sSQL As String, Optional ByRef sErr As String = "", Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional iTimeout As Integer = 0) As Integer
            Return GlobalDb().ExecuteNonQuery(sSQL, Nothing, sErr, conn, trans, iTimeout)
        End Function

        Public Function ExecuteNonQuery(sSQL As String, lstParams As IEnumerable(Of DbParameter), Optional ByRef sErr As String = "", Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional iTimeout As Integer = 0) As Integer
            Return GlobalDb().ExecuteNonQuery(sSQL, lstParams, sErr, conn, trans, iTimeout)
        End Function

        Public Function ExecuteScalarQuery(sSQL As String, Optional sConnString As String = "", Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As Integer
            ' The scalar comes back as an Integer.
            Return GlobalDb().ExecuteScalarQuery(sSQL, Nothing, sConnString, conn, trans, sErr)
        End Function

        Public Function ExecuteScalarQuery(sSQL As String, lstParams As IEnumerable(Of DbParameter), Optional sConnString As String = "", Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As Integer
            Return GlobalDb().ExecuteScalarQuery(sSQL, lstParams, sConnString, conn, trans, sErr)
        End Function

        Public Function GetDataTableBySQL(sSQL As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "", Optional iTimeout As Integer = -1) As DataTable
            Return GlobalDb().GetDataTableBySQL(sSQL, Nothing, conn, trans, sErr, iTimeout)
        End Function

        Public Function GetDataTableBySQL(sSQL As String, lstParams As IEnumerable(Of DbParameter), Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "", Optional iTimeout As Integer = -1) As DataTable
            Return GlobalDb().GetDataTableBySQL(sSQL, lstParams, conn, trans, sErr, iTimeout)
        End Function

        Public Function GetDataRowsBySQL(sSQL As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "", Optional iTimeout As Integer = -1) As DataRowCollection
            Return GlobalDb().GetDataRowsBySQL(sSQL, conn, trans, sErr, iTimeout)
        End Function

        Public Function GetDataRowsBySQL(sSQL As String, lstParams As IEnumerable(Of DbParameter), conn As DbConnection, trans As DbTransaction, Optional ByRef sErr As String = "") As DataRowCollection
            ' Nothing when the query fails (sErr set), otherwise the rows of the returned table.
            Dim dt As DataTable = GlobalDb().GetDataTableBySQL(sSQL, lstParams, conn, trans, sErr)
            Return If(dt Is Nothing, Nothing, dt.Rows)
        End Function

        Public Function GetDataRowsBySQL(sSQL As String, lstParams As List(Of DbParameter)) As DataRowCollection
            ' Runs without a caller's connection or transaction.
            Return GetDataRowsBySQL(sSQL, lstParams, Nothing, Nothing)
        End Function

        Public Function DoRecordsExist(sSQL As String, lstParams As IEnumerable(Of DbParameter), Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As Boolean
            Return GlobalDb().DoRecordsExist(sSQL, lstParams, conn, trans, sErr)
        End Function

        Public Function GetIDFromField(oValue As Object, sTable As String, Optional sField As String = "name", Optional iDefault As Integer = -1, Optional bIncludeDeleted As Boolean = False, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional bThrowOnError As Boolean = False) As Integer
            Return GlobalDb().GetIDFromField(oValue, sTable, sField, iDefault, bIncludeDeleted, conn, trans, bThrowOnError)
        End Function

        Public Function GetFieldFromID(oID As Object, sTable As String, Optional sField As String = "name", Optional sDefault As String = "", Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional sIDField As String = "id", Optional sExtraWhere As String = "", Optional bIncludeDeleted As Boolean = False) As String
            Return GlobalDb().GetFieldFromID(oID, sTable, sField, sDefault, conn, trans, sIDField, sExtraWhere, bIncludeDeleted)
        End Function

        Public Function GetFieldFromField(oValue As Object, sTable As String, sField As String, Optional sDefault As String = "", Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional sWhereField As String = "id", Optional sExtraWhere As String = "") As String
            Return GlobalDb().GetFieldFromField(oValue, sTable, sField, sDefault, conn, trans, sWhereField, sExtraWhere)
        End Function

        Public Function GetFieldFromDB(sTable As String, sWhere As String, sConnString As String, sField As String, Optional oDefault As Object = Nothing, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As Object
            Return GlobalDb().GetFieldFromDB(sTable, sWhere, sConnString, sField, oDefault, conn, trans)
        End Function

        ''' <summary>
        ''' conn and trans are ByRef, so the delegate may replace them, and the caller then commits,
        ''' rolls back and closes whatever they hold afterwards.
        ''' </summary>
        Public Delegate Sub DbSubroutineDelegate(ByRef conn As DbConnection, ByRef trans As DbTransaction)

        ''' <summary>Runs sub on a new connection (in a transaction when bTransaction, committed after it); a failure is rolled back and logged.</summary>
        Public Sub executeDbSubroutine(dbSub As DbSubroutineDelegate, bTransaction As Boolean)
            Dim conn As DbConnection = Nothing
            Dim trans As DbTransaction = Nothing
            Try
                ' Always uses the global connection string and type.
                conn = NewDBConnection(g_sConn)
                conn.Open()
                If bTransaction Then trans = conn.BeginTransaction()
                ' If dbSub sets trans to Nothing, neither commit nor rollback follows.
                dbSub(conn, trans)
                If trans IsNot Nothing Then trans.Commit()
            Catch ex As Exception
                ' The exception is logged and swallowed, so the caller gets no sign of failure.
                If trans IsNot Nothing Then trans.Rollback()
                AddToAppSpecificDatabaseLog("Database error: " & GetExceptionText(ex), LOG_TYPE.ERROR, LOG_SOURCE.SYSTEM)
            Finally
                ' Runs on success and on failure, so the connection is always closed once opened.
                CloseCmdAndConn(Nothing, conn)
            End Try
        End Sub

        Public Delegate Function DbFunctionDelegate(ByRef conn As DbConnection, ByRef trans As DbTransaction) As Boolean

        ''' <summary>Like executeDbSubroutine for a function: its result, committed only when True; False on failure.</summary>
        Public Function executeDbFunction(dbFunc As DbFunctionDelegate, bTransaction As Boolean) As Boolean
            Dim conn As DbConnection = Nothing
            Dim trans As DbTransaction = Nothing
            Try
                conn = NewDBConnection(g_sConn)
                conn.Open()
                If bTransaction Then trans = conn.BeginTransaction()
                Dim bRes As Boolean = dbFunc(conn, trans)
                If trans IsNot Nothing Then
                    ' A False result rolls back without logging anything.
                    If bRes Then trans.Commit() Else trans.Rollback()
                End If
                ' Returning inside Try still runs the Finally block, so the connection is closed
                ' first.
                Return bRes
            Catch ex As Exception
                If trans IsNot Nothing Then trans.Rollback()
                AddToAppSpecificDatabaseLog("Database error: " & GetExceptionText(ex), LOG_TYPE.ERROR, LOG_SOURCE.SYSTEM)
                Return False
            Finally
                CloseCmdAndConn(Nothing, conn)
            End Try
        End Function

        ''' <summary>A date as the text the program stores and compares timestamps with.</summary>
        Public Function SQL_DATE(dt As DateTime) As String
            ' Seven fraction digits with trailing zeros dropped: 10:00:00.5000000 is written as
            ' 10:00:00.5.
            Return dt.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")
        End Function

        ''' <summary>The value of sKey (e.g. "Data Source=") in a connection string, up to the next ";".</summary>
        Public Function ParseConnectionString(sConn As String, sKey As String) As String
            ' The first occurrence is found, ignoring case. The key is matched anywhere, so
            ' "Source=" would also match inside "Data Source=". For example, ("Data
            ' Source=x.db3;Version=3", "Data Source=") gives "x.db3". A missing key gives "", and
            ' the value is not trimmed.
            Dim i As Integer = sConn.IndexOf(sKey, StringComparison.OrdinalIgnoreCase)
            If i < 0 Then Return ""
            Dim sRest As String = sConn.Substring(i + sKey.Length)
            Return If(sRest.Contains(";"), sRest.Substring(0, sRest.IndexOf(";"c)), sRest)
        End Function

        ''' <summary>The rows of sTable whose sField equals oValue.</summary>
        Public Function GetDataRows(sTable As String, sField As String, oValue As Object, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As DataRowCollection
            Dim db As cDb = GlobalDb()
            ' sTable and sField are inserted into the SQL text verbatim; only the value is a
            ' parameter, typed Object.
            Dim dt As DataTable = db.GetDataTableBySQL("SELECT * FROM " & sTable & " WHERE " & sField & "=@value", {db.NewDbParameter("value", DbType.Object, oValue)}, conn, trans)
            Return If(dt Is Nothing, Nothing, dt.Rows)
        End Function

        ''' <summary>The rows cmd returns, on conn or on a connection of its own to sConnString.</summary>
        Public Function GetDataRowsByCommand(cmd As DbCommand, Optional sConnString As String = "", Optional conn As DbConnection = Nothing, Optional ByRef sErr As String = "") As DataRowCollection
            ' The command opens and closes a connection of its own only when neither conn nor the
            ' command has one. A connection already set on cmd is used as is and left open.
            Dim bOwn As Boolean = conn Is Nothing AndAlso cmd.Connection Is Nothing
            Try
                If bOwn Then
                    conn = NewDBConnection(sConnString)
                    conn.Open()
                End If
                If conn IsNot Nothing Then cmd.Connection = conn
                Dim dt As New DataTable()
                ' The adapter matches the type of cmd's connection. Fill opens a closed connection
                ' itself and closes it again.
                NewDbDataAdapter(cmd).Fill(dt)
                Return dt.Rows
            Catch ex As Exception
                ' Only the exception's message is kept.
                sErr = ex.Message
                Return Nothing
            Finally
                If bOwn Then CloseCmdAndConn(Nothing, conn)
            End Try
        End Function

        Public Function GetDataSetBySQL(sSQL As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataSet
            Dim dt As DataTable = GetDataTableBySQL(sSQL, conn, trans, sErr)
            ' Failure gives Nothing, not an empty DataSet; sErr carries the reason.
            If dt Is Nothing Then Return Nothing
            Dim ds As New DataSet()
            ds.Tables.Add(dt)
            Return ds
        End Function

        ''' <summary>Fills dt (emptied first when bClear) with the rows of sSQL on sConnString; False with sErr set on failure.</summary>
        Public Function DBQueryToDataTable(sSQL As String, ByRef dt As DataTable, sConnString As String, bClear As Boolean, ByRef sErr As String) As Boolean
            ' Runs on sConnString with the global type; an empty string means g_sConn.
            Dim dtNew As DataTable = GlobalDb(sConnString).GetDataTableBySQL(sSQL, Nothing, Nothing, Nothing, sErr)
            If dtNew Is Nothing Then Return False
            ' dt is ByRef, so a caller passing Nothing receives the new table.
            If dt Is Nothing Then dt = New DataTable()
            If bClear Then dt.Clear()
            ' Merge updates rows whose primary key matches and appends the rest; without a key
            ' every row is appended.
            dt.Merge(dtNew)
            Return True
        End Function

        ''' <summary>
        ''' conn must already be open, since the command does not open it. The parameters are added
        ''' as given.
        ''' </summary>
        Public Async Function ExecuteNonQueryAsync(sSQL As String, lstParams As IEnumerable(Of DbParameter), conn As DbConnection, Optional trans As DbTransaction = Nothing) As Task(Of Integer)
            Using cmd As DbCommand = NewDbCommand(sSQL, conn, trans)
                If lstParams IsNot Nothing Then
                    For Each p As DbParameter In lstParams
                        cmd.Parameters.Add(p)
                    Next
                End If
                ' The Await sits inside Using, so the command is disposed only after the query
                ' completes.
                Return Await cmd.ExecuteNonQueryAsync()
            End Using
        End Function

        ''' <summary>Marks the rows sWhere (a whole "WHERE ..." clause) selects as deleted (deleted_at, updated_at set to now).</summary>
        Public Function DeleteRecordWithFlag(sTable As String, sWhere As String, Optional ByRef sErr As String = "", Optional ByRef iRowsAffected As Integer = 0, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As Boolean
            Dim db As cDb = GlobalDb()
            ' sWhere follows SET directly and must start with WHERE; an empty sWhere marks every
            ' row. One @now value feeds both columns, so deleted_at and updated_at are identical.
            iRowsAffected = db.ExecuteNonQuery("UPDATE " & sTable & " SET deleted_at=@now, updated_at=@now " & sWhere, {db.NewDbParameter("now", DbType.DateTime, UtcNowForDBInsert())}, sErr, conn, trans)
            ' Only a negative count means failure; matching no rows still returns True.
            Return iRowsAffected >= 0
        End Function

        Public Function CreateOrLookupTableRercordFromIDAndName(oID As Object, sName As String, sTable As String, Optional sNameField As String = "name", Optional bIncludeDeleted As Boolean = False, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As Integer
            Return GlobalDb().CreateOrLookupTableRercordFromIDAndName(oID, sName, sTable, sNameField, bIncludeDeleted, conn, trans, sErr)
        End Function

        Public Function GetMaxIdFromTable(sTable As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As Integer
            Return GlobalDb().GetMaxIdFromTable(sTable, conn, trans, sErr)
        End Function

        Public Function GetDataRowFromTable(oID As Object, sTable As String, Optional sIDField As String = "", Optional ByRef sErr As String = "", Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As DataRow
            Return GlobalDb().GetDataRowFromTable(oID, sTable, sIDField, sErr, conn, trans)
        End Function

        Public Function InsertRecord(lstColumns As List(Of String), lstValues As List(Of Object), sTable As String, sConnString As String, Optional ByRef iRowsAffected As Integer = 0, Optional ByRef conn As DbConnection = Nothing, Optional ByRef trans As DbTransaction = Nothing, Optional ByRef sErr As String = "", Optional bCloseConn As Boolean = True, Optional ByRef iNewID As Integer = -1) As Boolean
            Return GlobalDb().InsertRecord(lstColumns, lstValues, sTable, sConnString, iRowsAffected, conn, trans, sErr, bCloseConn, iNewID)
        End Function

        Public Function UpdateRecord(lstColumns As List(Of String), lstValues As List(Of Object), sTable As String, sConnString As String, sWhere As String, Optional ByRef iRowsAffected As Integer = 0, Optional ByRef conn As DbConnection = Nothing, Optional ByRef trans As DbTransaction = Nothing, Optional ByRef sErr As String = "", Optional bCloseConn As Boolean = True) As Integer
            Return GlobalDb().UpdateRecord(lstColumns, lstValues, sTable, sConnString, sWhere, iRowsAffected, conn, trans, sErr, bCloseConn)
        End Function

        Public Function CopyRecord(sTable As String, iSourceID As Integer, lstColumns As List(Of String), lstValues As List(Of Object), Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef iNewID As Integer = -1) As Integer
            Return GlobalDb().CopyRecord(sTable, iSourceID, lstColumns, lstValues, conn, trans, iNewID)
        End Function

        Public Function GetTableSchema(sTable As String, conn As DbConnection, Optional trans As DbTransaction = Nothing) As String
            Return GlobalDb().GetTableSchema(sTable, conn, trans)
        End Function

        Public Function GetTableFieldsList(sTable As String, conn As DbConnection, Optional trans As DbTransaction = Nothing) As List(Of String)
            Return GlobalDb().GetTableFieldsList(sTable, conn, trans)
        End Function

        ''' <summary>
        ''' Filled by DBIndexAddStandard and read by whatever creates the indexes; duplicates are
        ''' not checked.
        ''' </summary>
        Public g_lstTablesIndexes As New List(Of cDb.DBIndexInfo)

        Public Sub DBIndexAddStandard(sName As String, sTable As String, sColumns As String, Optional sWhere As String = "", Optional bUnique As Boolean = False)
            g_lstTablesIndexes.Add(New cDb.DBIndexInfo(sName, sTable, sColumns, sWhere, bUnique))
        End Sub

        Public Function RunCreateIndex(di As cDb.DBIndexInfo, conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
            Return GlobalDb().RunCreateIndex(di, conn, trans, sErr)
        End Function

        Public Function AddOrUpdateExtendedPropertyDBVersion(sTable As String, sVersion As String, conn As DbConnection, trans As DbTransaction) As Boolean
            Return GlobalDb().SetTableVersion(sTable, sVersion, conn, trans)
        End Function

        ''' <summary>Creates sTable from g_htTableCreateStatements, or rebuilds it when g_htTableVersions asks a newer version.</summary>
        Public Function CreateTableIfNecessary(sTable As String, Optional ByRef sErr As String = "", Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional dicRename As Dictionary(Of String, String) = Nothing, Optional dicDefaults As Dictionary(Of String, String) = Nothing) As Boolean
            ' A table absent from g_htTableVersions is passed version 0.
            Return GlobalDb().CreateTableIfNecessary(sTable, g_htTableCreateStatements(sTable), NullToInteger(g_htTableVersions(sTable), 0), sErr, conn, trans, dicRename, dicDefaults)
        End Function

        ''' <summary>Fills a list or combo box with ItemWithID(text of sDisplayField, id) for each row of sSQL.</summary>
        Public Sub FillComboBoxFromDB(cbo As Object, sSQL As String, Optional sItemToSelect As String = "", Optional bForceSelection As Boolean = False, Optional iIDToSelect As Integer = -1, Optional bClear As Boolean = True, Optional sDisplayField As String = "name", Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional bIsListIdField As Boolean = False, Optional bAllowBlankEntries As Boolean = False, Optional sFirstItem As String = "DO_NOT_INCLUDE", Optional sSecondItem As String = "DO_NOT_INCLUDE")
            ' The id column is always "id" here; a failed query adds only the extra first and
            ' second items.
            FillCombo(cbo, GetDataTableBySQL(sSQL, conn, trans), "id", sDisplayField, sItemToSelect, bForceSelection, iIDToSelect, bClear, bAllowBlankEntries, sFirstItem, sSecondItem)
        End Sub

        ''' <summary>The same on the database of sConn, with its id and text fields named.</summary>
        Public Sub FillComboBoxFromDB(cbo As Object, sSQL As String, sConn As String, sIDField As String, sDisplayField As String, Optional sFirstItem As String = "DO_NOT_INCLUDE", Optional sSecondItem As String = "DO_NOT_INCLUDE", Optional sItemToSelect As String = "", Optional bForceSelection As Boolean = False, Optional bIsListIdField As Boolean = False, Optional bAllowBlankEntries As Boolean = False, Optional ByRef sErr As String = "")
            ' Query errors are returned in sErr. The list is always cleared first, and no id is
            ' preselected.
            FillCombo(cbo, GlobalDb(sConn).GetDataTableBySQL(sSQL, Nothing, Nothing, sErr), sIDField, sDisplayField, sItemToSelect, bForceSelection, -1, True, bAllowBlankEntries, sFirstItem, sSecondItem)
        End Sub

        ' "DO_NOT_INCLUDE" leaves an extra first or second entry (id -1) out.
        Private Sub FillCombo(cbo As Object, dt As DataTable, sIDField As String, sDisplayField As String, sItemToSelect As String, bForceSelection As Boolean, iIDToSelect As Integer, bClear As Boolean, bAllowBlankEntries As Boolean, sFirstItem As String, sSecondItem As String)
            ' cbo is late bound, so any control exposing Items, SelectedItem and SelectedIndex
            ' works.
            If bClear Then cbo.Items.Clear()
            ' The extra entries come before the data rows and carry id -1. iIDToSelect of -1
            ' disables selection by id, so they can only be chosen by text or by bForceSelection.
            If sFirstItem <> "DO_NOT_INCLUDE" Then cbo.Items.Add(New Forms.ItemWithID(sFirstItem, -1))
            If sSecondItem <> "DO_NOT_INCLUDE" Then cbo.Items.Add(New Forms.ItemWithID(sSecondItem, -1))
            If dt Is Nothing Then Return
            For Each dr As DataRow In dt.Rows
                Dim sText As String = NullToString(dr(sDisplayField))
                ' Blank or whitespace-only names are skipped unless bAllowBlankEntries.
                If sText.Trim() = "" AndAlso Not bAllowBlankEntries Then Continue For
                Dim item As New Forms.ItemWithID(sText, dr(sIDField))
                cbo.Items.Add(item)
                ' A NULL or unreadable id becomes -2 and never matches. When several rows match,
                ' the last one is selected.
                If iIDToSelect <> -1 AndAlso NullToInteger(dr(sIDField), -2) = iIDToSelect Then cbo.SelectedItem = item
            Next
            ' Selection by text runs after selection by id and overrides it. The loop does not
            ' stop, so the last item with that text is selected.
            If sItemToSelect <> "" Then
                For i As Integer = 0 To cbo.Items.Count - 1
                    If cbo.Items(i).ToString() = sItemToSelect Then cbo.SelectedIndex = i
                Next
            ElseIf bForceSelection AndAlso cbo.SelectedIndex < 0 AndAlso cbo.Items.Count > 0 Then
                cbo.SelectedIndex = 0
            End If
        End Sub

    End Module

End Namespace
