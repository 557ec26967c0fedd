Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports Ralvaria.DatabaseSync
Imports Ralvaria.DatabaseSync.modDatabase

Namespace Utilities

    ''' <summary>
    ''' One database: its connection string and provider name ("System.Data.SQLite", "System.Data.SqlClient",
    ''' "MySql.Data.MySqlClient", "Npgsql", "System.Data.Odbc", "System.Data.OleDb").
    ''' A helper given no connection opens its own on the connection string and closes it again.
    ''' </summary>
    Public Class cDb
        ''' <summary>
        ''' The connection string used whenever a helper gets neither a connection nor a connection
        ''' string of its own.
        ''' </summary>
        Private ReadOnly m_sConnString As String
        ''' <summary>
        ''' The provider name; ConnDbType resolves it to a DB_TYPES value on each use, and an
        ''' unknown name resolves to UNSPECIFIED, which every Case Else below handles as SQLite.
        ''' </summary>
        Private ReadOnly m_sConnType As String

        ' Without a provider name the global connection type's is taken.
        Public Sub New(Optional sConnString As String = "", Optional sConnType As String = Nothing)
            m_sConnString = sConnString
            ' Only Nothing falls back to the global type; any other string is kept exactly as
            ' given and resolved later by GetDbConnTypeFromName.
            m_sConnType = If(sConnType, GetDbConnNameType(g_iConnType))
        End Sub

        Public ReadOnly Property ConnectionString As String
            Get
                Return m_sConnString
            End Get
        End Property

        Public Function ConnectionType() As String
            Return m_sConnType
        End Function

        ''' <summary>
        ''' Every value not listed here, SQLITE and UNSPECIFIED among them, gets the SQLite provider
        ''' name.
        ''' </summary>
        Public Shared Function GetDbConnNameType(iType As DB_TYPES) As String
            Select Case iType
                Case DB_TYPES.SQLSERVER : Return "System.Data.SqlClient"
                Case DB_TYPES.MYSQL : Return "MySql.Data.MySqlClient"
                Case DB_TYPES.POSTGRESQL : Return "Npgsql"
                Case DB_TYPES.ODBC : Return "System.Data.Odbc"
                Case DB_TYPES.OLEDB : Return "System.Data.OleDb"
                Case Else : Return "System.Data.SQLite"
            End Select
        End Function

        ''' <summary>
        ''' Reverse lookup by trying each enum value and comparing case-insensitively, so "npgsql"
        ''' gives POSTGRESQL; a name that matches nothing gives UNSPECIFIED.
        ''' </summary>
        Public Shared Function GetDbConnTypeFromName(sConnType As String) As DB_TYPES
            For Each iType As DB_TYPES In [Enum].GetValues(GetType(DB_TYPES))
                ' UNSPECIFIED is skipped because GetDbConnNameType also gives it the SQLite name,
                ' so "System.Data.SQLite" resolves to the first other member with that name and
                ' not to UNSPECIFIED.
                If iType <> DB_TYPES.UNSPECIFIED AndAlso String.Equals(GetDbConnNameType(iType), sConnType, StringComparison.OrdinalIgnoreCase) Then Return iType
            Next
            Return DB_TYPES.UNSPECIFIED
        End Function

        Public Shared Function GetDefaultDBName() As String
            Return "xpress_entry.db3"
        End Function

        Public Shared Function BuildSQLServerConnectionString(sServer As String, sInstance As String, sPort As String, sDatabase As String, bWindowsAuth As Boolean, sUser As String, sPassword As String) As String
            Dim sb As New SqlConnectionStringBuilder()
            ' Builds server[\instance][,port]: "srv", "SQL1" and "1433" give "srv\SQL1,1433",
            ' while a blank instance and a blank port leave just "srv".
            sb.DataSource = sServer & If(String.IsNullOrWhiteSpace(sInstance), "", "\" & sInstance) & If(String.IsNullOrWhiteSpace(sPort), "", "," & sPort)
            sb.InitialCatalog = sDatabase
            sb.IntegratedSecurity = bWindowsAuth
            ' With Windows authentication the user and password are left out of the string
            ' altogether.
            If Not bWindowsAuth Then
                sb.UserID = sUser
                sb.Password = sPassword
            End If
            Return sb.ConnectionString
        End Function

        ''' <summary>
        ''' Worked out again from the stored name on every access; used to choose a dialect whenever
        ''' no connection object is at hand.
        ''' </summary>
        Private ReadOnly Property ConnDbType As DB_TYPES
            Get
                Return GetDbConnTypeFromName(m_sConnType)
            End Get
        End Property

        ''' <summary>A new, closed connection; Nothing (and sError set) when the provider cannot make one.</summary>
        Public Function CreateDbConnection(Optional ByRef sError As String = "", Optional sConnString As String = "") As DbConnection
            ' An empty override falls back to the stored string, but the provider is still taken
            ' from the stored name and not from the string that was passed.
            If String.IsNullOrEmpty(sConnString) Then sConnString = m_sConnString
            Try
                Select Case ConnDbType
                    Case DB_TYPES.SQLSERVER : Return New SqlConnection(sConnString)
                    Case DB_TYPES.MYSQL : Return New MySqlConnector.MySqlConnection(sConnString)
                    Case DB_TYPES.POSTGRESQL : Return New Npgsql.NpgsqlConnection(sConnString)
                    Case DB_TYPES.ODBC : Return New Odbc.OdbcConnection(sConnString)
                    Case DB_TYPES.OLEDB : Return New OleDb.OleDbConnection(sConnString)
                    Case Else
                        ' The connection is handed back closed; SQLiteOpened does its work later,
                        ' on each Open.
                        Dim conn As New SQLiteConnection(sConnString)
                        ' The handler is Shared, so the connection holds no reference to this cDb
                        ' instance.
                        AddHandler conn.StateChange, AddressOf SQLiteOpened
                        Return conn
                End Select
            Catch ex As Exception
                sError = ex.Message
                Return Nothing
            End Try
        End Function

        ' The program's SQL, written for SQL Server too, also runs on SQLite: the SQL Server functions it uses
        ' (NOW() and GETUTCDATE() as UTC text like UtcNowForDBInsert, GETDATE() local, DATALENGTH in bytes, LEN) and MySQL's
        ' CONCAT (any number of arguments, NULL when one is NULL; SQLite has one only from 3.44) are given to each SQLite
        ' connection, with the PRAGMAs set on the command line (g_sSQLiteDB...).
        Private Shared Sub SQLiteOpened(sender As Object, e As StateChangeEventArgs)
            If e.CurrentState <> ConnectionState.Open Then Return
            Dim conn As SQLiteConnection = CType(sender, SQLiteConnection)
            ' FFFFFFF omits trailing zero digits of the fraction, and the dot too when the
            ' fraction is zero, so a time falling on a whole second prints as plain "yyyy-MM-dd
            ' HH:mm:ss".
            conn.CreateFunction("NOW", Function() modDatabase.UtcNowForDBInsert().ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF"))
            ' NULL in gives NULL out; a byte array counts its bytes, and anything else counts the
            ' UTF-8 bytes of its text, so 'é' gives 2 where LEN gives 1.
            conn.CreateFunction("DATALENGTH", Function(o As Object) If(o Is Nothing OrElse IsDBNull(o), CType(Nothing, Long?), If(TypeOf o Is Byte(), CType(o, Byte()).LongLength, Text.Encoding.UTF8.GetByteCount(o.ToString()))))
            conn.CreateFunction("GETUTCDATE", Function() DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF"))
            conn.CreateFunction("GETDATE", Function() DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF"))
            ' The arguments arrive as one array, so any number is accepted; each is turned into
            ' text with the invariant culture, so CONCAT('a', 1.5) gives 'a1.5' whatever the
            ' machine's culture.
            conn.CreateFunction(Of String)("CONCAT", Function(a As Object()) If(a.Any(Function(o) o Is Nothing OrElse IsDBNull(o)), Nothing, String.Concat(a.Select(Function(o) Convert.ToString(o, Globalization.CultureInfo.InvariantCulture)))))
            For Each kv In {New KeyValuePair(Of String, String)("journal_mode", g_sSQLiteDBJournalMode), New KeyValuePair(Of String, String)("locking_mode", g_sSQLiteDBLockingMode), New KeyValuePair(Of String, String)("synchronous", g_sSQLiteDBSynchronousMode)}
                If System.Text.RegularExpressions.Regex.IsMatch(If(kv.Value, ""), "^[A-Za-z0-9]+$") Then
                    Using cmd As DbCommand = conn.CreateCommand()
                        cmd.CommandText = "PRAGMA " & kv.Key & "=" & kv.Value
                        cmd.ExecuteNonQuery()
                    End Using
                End If
            Next
            ' Trailing spaces are dropped before counting and leading ones kept, so LEN(' ab  ')
            ' gives 3; NULL gives NULL.
            conn.CreateFunction("LEN", Function(o As Object) If(o Is Nothing OrElse IsDBNull(o), CType(Nothing, Long?), o.ToString().TrimEnd().Length))
        End Sub

        ''' <summary>SQL Server's "SELECT [DISTINCT] TOP n ..." as SQLite's "SELECT ... LIMIT n" (also in parenthesised sub-queries), ISNULL( as IFNULL(.</summary>
        Private Shared Function TranslateForSQLite(sSQL As String) As String
            ' Matches ISNULL in any case with optional spaces before the parenthesis; the word
            ' boundary leaves a name such as MYISNULL( alone.
            sSQL = System.Text.RegularExpressions.Regex.Replace(sSQL, "\bISNULL\s*\(", "IFNULL(", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' Only a literal digit count is matched, so TOP (5) or TOP @n stays as written; group
            ' 1 holds "DISTINCT " together with its trailing whitespace, when present.
            Dim rx As New System.Text.RegularExpressions.Regex("\bSELECT\s+(DISTINCT\s+)?TOP\s+(\d+)\s+", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' Matches are handled from last to first, so text rewritten further on never moves the
            ' index of a match still waiting, and inner sub-queries are done before the query
            ' around them.
            Dim ms = rx.Matches(sSQL).Cast(Of System.Text.RegularExpressions.Match)().Reverse().ToList()
            For Each m As System.Text.RegularExpressions.Match In ms
                ' The query ends where its enclosing parenthesis closes, or at the end of the text.
                Dim iDepth As Integer = 0, iEnd As Integer = sSQL.Length, bQuote As Boolean = False
                For i As Integer = m.Index + m.Length To sSQL.Length - 1
                    Dim c As Char = sSQL(i)
                    ' Each single quote flips the in-string flag, so parentheses inside a literal
                    ' are not counted; a doubled '' flips it twice and leaves it as it was.
                    If c = "'"c Then bQuote = Not bQuote
                    If bQuote Then Continue For
                    If c = "("c Then iDepth += 1
                    If c = ")"c Then iDepth -= 1
                    ' The first ')' with no matching '(' closes the enclosing sub-query, and the
                    ' LIMIT must go before it.
                    If iDepth < 0 Then
                        iEnd = i
                        Exit For
                    End If
                Next
                Dim sBody As String = sSQL.Substring(m.Index + m.Length, iEnd - m.Index - m.Length).TrimEnd()
                ' A trailing semicolon is moved after the LIMIT only when the query runs to the
                ' end of the text; inside a sub-query the text after the closing parenthesis is
                ' left untouched.
                Dim bSemicolon As Boolean = iEnd = sSQL.Length AndAlso sBody.EndsWith(";")
                If bSemicolon Then sBody = sBody.TrimEnd(";"c)
                ' Example: "SELECT TOP 5 a FROM t WHERE x IN (SELECT TOP 1 b FROM u);" first
                ' becomes "...IN (SELECT b FROM u\nLIMIT 1 );" and then "SELECT a FROM t WHERE x
                ' IN (SELECT b FROM u\nLIMIT 1 )\nLIMIT 5;", so an ORDER BY stays ahead of the
                ' LIMIT.
                sSQL = sSQL.Substring(0, m.Index) & "SELECT " & m.Groups(1).Value & sBody & vbLf & "LIMIT " & m.Groups(2).Value & If(bSemicolon, ";", If(iEnd < sSQL.Length, " ", "")) & sSQL.Substring(iEnd)
            Next
            Return sSQL
        End Function

        ''' <summary>Opens conn and tells whether it worked.</summary>
        Public Function TestConnection(Optional ByRef sErr As String = "") As Boolean
            Try
                ' The test connection always belongs to this call, and the Using disposes it
                ' whatever the outcome.
                Using conn As DbConnection = CreateDbConnection(sErr)
                    ' CreateDbConnection has already put its message into sErr.
                    If conn Is Nothing Then Return False
                    conn.Open()
                    Return True
                End Using
            Catch ex As Exception
                sErr = ex.Message
                Return False
            End Try
        End Function

        Public Function NewDbCommand(sSQL As String, conn As DbConnection, Optional trans As DbTransaction = Nothing) As DbCommand
            Dim cmd As DbCommand = conn.CreateCommand()
            ' Whether SQL is translated depends on the actual connection type, not on the stored
            ' provider name, so the same SQL text serves every provider.
            cmd.CommandText = If(TypeOf conn Is SQLiteConnection, TranslateForSQLite(sSQL), sSQL)
            ' Nothing leaves the command outside any transaction.
            cmd.Transaction = trans
            Return cmd
        End Function

        Public Function NewDbParameter(sName As String, iType As DbType, Optional oValue As Object = Nothing) As DbParameter
            Dim p As DbParameter
            ' The parameter class follows the stored provider name, not any particular connection;
            ' PrepareCommand carries it over when the connection turns out to be of another kind.
            Select Case ConnDbType
                Case DB_TYPES.SQLSERVER : p = New SqlParameter()
                Case DB_TYPES.MYSQL : p = New MySqlConnector.MySqlParameter()
                Case DB_TYPES.POSTGRESQL : p = New Npgsql.NpgsqlParameter()
                Case DB_TYPES.ODBC : p = New Odbc.OdbcParameter()
                Case DB_TYPES.OLEDB : p = New OleDb.OleDbParameter()
                Case Else
                    p = New SQLiteParameter()
                    ' A Guid goes in as its text (Guid.ToString), the form the program's SQL compares it with (dm_guid='...').
                    If TypeOf oValue Is Guid Then oValue = oValue.ToString()
            End Select
            p.ParameterName = sName
            ' DbType.Object means "do not set", so the provider infers the type from the value.
            If iType <> System.Data.DbType.Object Then p.DbType = iType
            ' Nothing becomes DBNull, so a missing value is sent as SQL NULL.
            p.Value = If(oValue, DBNull.Value)
            Return p
        End Function

        ''' <summary>Adds a parameter named sName with value oValue (Nothing as NULL) to cmd.</summary>
        Public Sub AddNewDBParameter(cmd As DbCommand, sName As String, oValue As Object)
            ' Made by the command itself, so it always matches the command's provider; no DbType
            ' is set, and the provider infers it from the value.
            Dim p As DbParameter = cmd.CreateParameter()
            p.ParameterName = sName
            p.Value = If(oValue, DBNull.Value)
            cmd.Parameters.Add(p)
        End Sub

        ' The adapter goes by the command's own connection when it has one.
        Public Function NewDbDataAdapter(cmd As DbCommand) As DbDataAdapter
            ' A command made by conn.CreateCommand has the same provider as its connection, so the
            ' casts below fit; the stored provider name decides only when the command has no
            ' connection.
            Select Case If(cmd.Connection Is Nothing, ConnDbType, ConnType(cmd.Connection))
                Case DB_TYPES.SQLSERVER : Return New SqlDataAdapter(CType(cmd, SqlCommand))
                Case DB_TYPES.MYSQL : Return New MySqlConnector.MySqlDataAdapter(CType(cmd, MySqlConnector.MySqlCommand))
                Case DB_TYPES.POSTGRESQL : Return New Npgsql.NpgsqlDataAdapter(CType(cmd, Npgsql.NpgsqlCommand))
                Case DB_TYPES.ODBC : Return New Odbc.OdbcDataAdapter(CType(cmd, Odbc.OdbcCommand))
                Case DB_TYPES.OLEDB : Return New OleDb.OleDbDataAdapter(CType(cmd, OleDb.OleDbCommand))
                Case Else : Return New SQLiteDataAdapter(cmd)
            End Select
        End Function

        ''' <summary>The SQL that reads the id of the row last inserted on the same connection.</summary>
        Public Function SQL_LAST_INSERTED_IDENTITY(Optional conn As DbConnection = Nothing) As String
            ' Every query here reads the last id generated on the connection that runs it, so it
            ' has to run on the connection that did the insert, as InsertRecord does.
            Select Case If(conn Is Nothing, ConnDbType, ConnType(conn))
                Case DB_TYPES.SQLSERVER, DB_TYPES.ODBC, DB_TYPES.OLEDB : Return "SELECT @@IDENTITY"
                Case DB_TYPES.MYSQL : Return "SELECT LAST_INSERT_ID()"
                Case DB_TYPES.POSTGRESQL : Return "SELECT lastval()"
                Case Else : Return "SELECT last_insert_rowid()"
            End Select
        End Function

        ''' <summary>SQL turning the UTC time in sField into local time.</summary>
        Public Function SQL_LOCALTIME(sField As String) As String
            Select Case ConnDbType
                ' Adds the server's current UTC offset in minutes, so a server running at UTC+2
                ' adds 120; the offset in effect now is used, whatever it was at the stored time.
                Case DB_TYPES.SQLSERVER : Return "DATEADD(minute, DATEDIFF(minute, GETUTCDATE(), GETDATE()), " & sField & ")"
                Case DB_TYPES.MYSQL : Return "CONVERT_TZ(" & sField & ", '+00:00', @@session.time_zone)"
                Case DB_TYPES.POSTGRESQL : Return "((" & sField & ") AT TIME ZONE 'UTC' AT TIME ZONE current_setting('TimeZone'))"
                ' SQLite's 'localtime' modifier converts with the time zone of the process running
                ' SQLite, here this program.
                Case Else : Return "datetime(" & sField & ", 'localtime')"
            End Select
        End Function

        ''' <summary>
        ''' Checked by runtime type; anything not of the five listed classes, Nothing included,
        ''' counts as SQLite, which is why callers test for Nothing first and fall back to
        ''' ConnDbType.
        ''' </summary>
        Friend Shared Function ConnType(conn As DbConnection) As DB_TYPES
            If TypeOf conn Is SqlConnection Then Return DB_TYPES.SQLSERVER
            If TypeOf conn Is MySqlConnector.MySqlConnection Then Return DB_TYPES.MYSQL
            If TypeOf conn Is Npgsql.NpgsqlConnection Then Return DB_TYPES.POSTGRESQL
            If TypeOf conn Is Odbc.OdbcConnection Then Return DB_TYPES.ODBC
            If TypeOf conn Is OleDb.OleDbConnection Then Return DB_TYPES.OLEDB
            Return DB_TYPES.SQLITE
        End Function

        ' Opens a connection of our own when none is given; bOwn tells the caller to close it.
        Private Function OpenConn(conn As DbConnection, ByRef bOwn As Boolean, Optional sConnString As String = "") As DbConnection
            ' bOwn is set before anything can throw, so the caller's Finally knows whether the
            ' connection is its own to dispose.
            bOwn = conn Is Nothing
            If bOwn Then
                Dim sErr As String = ""
                conn = CreateDbConnection(sErr, sConnString)
                ' Turns a failed creation into an exception, which the caller's Try catches and
                ' copies into its own sErr.
                If conn Is Nothing Then Throw New InvalidOperationException(sErr)
            End If
            ' A caller's closed connection is opened here but not marked as owned, so it stays
            ' open when the helper finishes.
            If conn.State <> ConnectionState.Open Then conn.Open()
            Return conn
        End Function

        Private Function PrepareCommand(sSQL As String, lstParams As IEnumerable(Of DbParameter), conn As DbConnection, trans As DbTransaction, iTimeout As Integer) As DbCommand
            Dim cmd As DbCommand = NewDbCommand(sSQL, conn, trans)
            ' Zero or a negative value leaves the provider's default timeout; GetDataTableBySQL
            ' passes -1 by default.
            If iTimeout > 0 Then cmd.CommandTimeout = iTimeout
            If lstParams IsNot Nothing Then
                For Each p As DbParameter In lstParams
                    ' A parameter made for another provider (the global database's) is carried over to this one's kind.
                    Dim pCmd As DbParameter = cmd.CreateParameter()
                    If pCmd.GetType() Is p.GetType() Then
                        ' A parameter of the right class is added as it is, so output values land
                        ' straight in the caller's object; clearing cmd.Parameters after executing
                        ' detaches it so it can be added to another command.
                        pCmd = p
                    Else
                        pCmd.ParameterName = p.ParameterName
                        ' Name, DbType, value and a non-input direction are copied; size,
                        ' precision and scale are not.
                        pCmd.DbType = p.DbType
                        pCmd.Value = p.Value
                        If p.Direction <> ParameterDirection.Input Then pCmd.Direction = p.Direction
                    End If
                    cmd.Parameters.Add(pCmd)
                Next
            End If
            Return cmd
        End Function

        ''' <summary>Rows affected (0 for statements that report none), or -1 with sErr set.</summary>
        Public Function ExecuteNonQuery(ByRef sSQL As String, Optional ByRef sErr As String = "", Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional iTimeout As Integer = 0) As Integer
            ' The same as the overload below with no parameters.
            Return ExecuteNonQuery(sSQL, Nothing, sErr, conn, trans, iTimeout)
        End Function

        Public Function ExecuteNonQuery(sSQL As String, lstParams As IEnumerable(Of DbParameter), Optional ByRef sErr As String = "", Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional iTimeout As Integer = 0) As Integer
            Dim bOwn As Boolean = False
            Try
                conn = OpenConn(conn, bOwn)
                Using cmd As DbCommand = PrepareCommand(sSQL, lstParams, conn, trans, iTimeout)
                    ' Providers report -1 for statements that affect no rows, such as SELECT;
                    ' clamping it to 0 keeps -1 as the sign of failure alone.
                    Dim iRes As Integer = Math.Max(cmd.ExecuteNonQuery(), 0)
                    cmd.Parameters.Clear()
                    Return iRes
                End Using
            Catch ex As Exception
                sErr = ex.Message
                Return -1
            Finally
                ' Only a connection opened here is disposed; a caller's connection stays open even
                ' after an error.
                If bOwn AndAlso conn IsNot Nothing Then conn.Dispose()
            End Try
        End Function

        ''' <summary>Runs the stored procedure sProcName with the parameters; its return count, or -1 with sErr set.</summary>
        Public Function ExecuteStoredProcedure(sProcName As String, lstParams As IEnumerable(Of DbParameter), ByRef sErr As String, conn As DbConnection, Optional trans As DbTransaction = Nothing) As Integer
            Dim bOwn As Boolean = False
            Try
                conn = OpenConn(conn, bOwn)
                Using cmd As DbCommand = PrepareCommand(sProcName, lstParams, conn, trans, 0)
                    ' Set after PrepareCommand, so sProcName is the command text and is sent as
                    ' the procedure name.
                    cmd.CommandType = CommandType.StoredProcedure
                    Dim iRes As Integer = Math.Max(cmd.ExecuteNonQuery(), 0)
                    ' Output values go back to the caller's parameters (carried over ones too).
                    For Each pair In If(lstParams, {}).Zip(cmd.Parameters.Cast(Of DbParameter)(), Function(a, b) New With {a, b})
                        ' Parameters reused as they were (pair.a Is pair.b) already hold their
                        ' output values; only carried-over copies need the value copied back.
                        If pair.a IsNot pair.b AndAlso pair.b.Direction <> ParameterDirection.Input Then pair.a.Value = pair.b.Value
                    Next
                    cmd.Parameters.Clear()
                    Return iRes
                End Using
            Catch ex As Exception
                sErr = ex.Message
                Return -1
            Finally
                If bOwn AndAlso conn IsNot Nothing Then conn.Dispose()
            End Try
        End Function

        ''' <summary>The first column of the first row (Nothing for none or NULL); on a connection of its own made from sConnString when no conn is given.</summary>
        Private Function ScalarValue(sSQL As String, lstParams As IEnumerable(Of DbParameter), Optional sConnString As String = "", Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As Object
            Dim bOwn As Boolean = False
            Try
                conn = OpenConn(conn, bOwn, sConnString)
                Using cmd As DbCommand = PrepareCommand(sSQL, lstParams, conn, trans, 0)
                    ' ExecuteScalar gives Nothing when there is no row and DBNull for a NULL
                    ' value; both come back as Nothing, and a failure does too, with only sErr
                    ' set.
                    Dim o As Object = cmd.ExecuteScalar()
                    cmd.Parameters.Clear()
                    Return If(IsDBNull(o), Nothing, o)
                End Using
            Catch ex As Exception
                sErr = ex.Message
                Return Nothing
            Finally
                If bOwn AndAlso conn IsNot Nothing Then conn.Dispose()
            End Try
        End Function

        ''' <summary>The (numeric) first column of the first row; 0 for none or NULL, -1 with sErr set on failure.</summary>
        Public Function ExecuteScalarQuery(sSQL As String, lstParams As IEnumerable(Of DbParameter), Optional sConnString As String = "", Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As Integer
            ' A local error string is used so that text already in the caller's sErr cannot be
            ' mistaken for a failure of this call.
            Dim sError As String = ""
            Dim o As Object = ScalarValue(sSQL, lstParams, sConnString, conn, trans, sError)
            If sError <> "" Then
                sErr = sError
                Return -1
            End If
            ' No row or NULL gives 0; a query whose real value is -1 also returns -1, and only
            ' sErr tells that apart from a failure.
            Return NullToInteger(o, 0)
        End Function

        Public Function ExecuteScalarQuery(sSQL As String, Optional sConnString As String = "", Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As Integer
            Return ExecuteScalarQuery(sSQL, Nothing, sConnString, conn, trans, sErr)
        End Function

        ''' <summary>The query's rows as a DataTable, or Nothing with sErr set.</summary>
        Public Function GetDataTableBySQL(sSQL As String, lstParams As IEnumerable(Of DbParameter), Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "", Optional iTimeout As Integer = -1) As DataTable
            Dim bOwn As Boolean = False
            Try
                conn = OpenConn(conn, bOwn)
                Using cmd As DbCommand = PrepareCommand(sSQL, lstParams, conn, trans, iTimeout)
                    Dim dt As New DataTable()
                    ' Fill on a connection that is already open leaves it open, so OpenConn's
                    ' ownership rule still decides who closes it.
                    NewDbDataAdapter(cmd).Fill(dt)
                    cmd.Parameters.Clear()
                    Return dt
                End Using
            Catch ex As Exception
                sErr = ex.Message
                Return Nothing
            Finally
                If bOwn AndAlso conn IsNot Nothing Then conn.Dispose()
            End Try
        End Function

        Public Function GetDataTableBySQL(sSQL As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "", Optional iTimeout As Integer = -1) As DataTable
            Return GetDataTableBySQL(sSQL, Nothing, conn, trans, sErr, iTimeout)
        End Function

        ''' <summary>
        ''' Nothing when the query fails, with sErr set; the rows belong to a table only they keep
        ''' alive.
        ''' </summary>
        Public Function GetDataRowsBySQL(sSQL As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "", Optional iTimeout As Integer = -1) As DataRowCollection
            Dim dt As DataTable = GetDataTableBySQL(sSQL, Nothing, conn, trans, sErr, iTimeout)
            Return If(dt Is Nothing, Nothing, dt.Rows)
        End Function

        Public Function DoRecordsExist(sSQL As String, lstParams As IEnumerable(Of DbParameter), Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As Boolean
            ' All matching rows are fetched just to be counted, so a SELECT that returns only what
            ' is needed keeps this cheap; a failure also gives False, with sErr set.
            Dim dt As DataTable = GetDataTableBySQL(sSQL, lstParams, conn, trans, sErr)
            Return dt IsNot Nothing AndAlso dt.Rows.Count > 0
        End Function

        ''' <summary>The id of the first row whose sField equals oValue; iDefault when there is none.</summary>
        Public Function GetIDFromField(oValue As Object, sTable As String, Optional sField As String = "name", Optional iDefault As Integer = -1, Optional bIncludeDeleted As Boolean = False, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional bThrowOnError As Boolean = False, Optional dbConn As DbConnection = Nothing) As Integer
            Dim sErr As String = ""
            ' Rows with a deleted_at value are skipped unless bIncludeDeleted; dbConn is used only
            ' when conn is Nothing.
            Dim o As Object = ScalarValue("SELECT id FROM " & sTable & " WHERE " & sField & "=@value" & If(bIncludeDeleted, "", " AND deleted_at IS NULL"),
                                                 {NewDbParameter("value", System.Data.DbType.Object, oValue)}, "", If(conn, dbConn), trans, sErr)
            ' Without bThrowOnError an error is dropped, and the result is iDefault just as if no
            ' row matched.
            If sErr <> "" AndAlso bThrowOnError Then Throw New InvalidOperationException(sErr)
            ' CInt converts whatever numeric type the provider returns for id.
            Return If(o Is Nothing, iDefault, CInt(o))
        End Function

        ''' <summary>sField of the row whose sIDField equals oID, as text; sDefault when there is none.</summary>
        Public Function GetFieldFromID(oID As Object, sTable As String, Optional sField As String = "name", Optional sDefault As String = "", Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional sIDField As String = "id", Optional sExtraWhere As String = "", Optional bIncludeDeleted As Boolean = False) As String
            ' sExtraWhere is appended as raw SQL after AND; errors are not reported and give
            ' sDefault, the same as no row.
            Dim o As Object = ScalarValue("SELECT " & sField & " FROM " & sTable & " WHERE " & sIDField & "=@id" & If(bIncludeDeleted, "", " AND deleted_at IS NULL") & If(sExtraWhere = "", "", " AND " & sExtraWhere),
                                                 {NewDbParameter("id", System.Data.DbType.Object, oID)}, "", conn, trans)
            Return If(o Is Nothing, sDefault, o.ToString())
        End Function

        ''' <summary>sField of the row whose sWhereField (external_id for the plug-ins, which omit it) equals oValue, as text; sDefault when there is none.</summary>
        Public Function GetFieldFromField(oValue As Object, sTable As String, sField As String, Optional sDefault As String = "", Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional sWhereField As String = "external_id", Optional sExtraWhere As String = "") As String
            ' Passes True for bIncludeDeleted, so deleted rows are searched too.
            Return GetFieldFromID(oValue, sTable, sField, sDefault, conn, trans, sWhereField, sExtraWhere, True)
        End Function

        ''' <summary>sField of the first row of sTable matching sWhere; oDefault when there is none.</summary>
        Public Function GetFieldFromDB(sTable As String, sWhere As String, sConnString As String, sField As String, Optional oDefault As Object = Nothing, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As Object
            ' Builds the SELECT and hands it on; the CType picks the overload with a parameter
            ' list, here empty.
            Return GetFieldFromDB("SELECT " & sField & " FROM " & sTable & " WHERE " & sWhere, CType(Nothing, IEnumerable(Of DbParameter)), sConnString, sField, oDefault, conn, trans)
        End Function

        ''' <summary>sField of the first row the query returns; oDefault when there is none.</summary>
        Public Function GetFieldFromDB(sSQL As String, lstParams As IEnumerable(Of DbParameter), sConnString As String, sField As String, Optional oDefault As Object = Nothing, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As Object
            Dim bOwn As Boolean = False
            Try
                conn = OpenConn(conn, bOwn, sConnString)
                Using cmd As DbCommand = PrepareCommand(sSQL, lstParams, conn, trans, 0)
                    Using rdr As DbDataReader = cmd.ExecuteReader()
                        ' Only the first row is read, and sField must be the column name as the
                        ' reader reports it.
                        Dim o As Object = If(rdr.Read(), rdr(sField), Nothing)
                        rdr.Close()
                        cmd.Parameters.Clear()
                        Return If(o Is Nothing OrElse IsDBNull(o), oDefault, o)
                    End Using
                End Using
            Catch ex As Exception
                ' Any failure gives oDefault with no message, exactly as if no row matched.
                Return oDefault
            Finally
                If bOwn AndAlso conn IsNot Nothing Then conn.Dispose()
            End Try
        End Function

        Public Function GetMaxIdFromTable(sTable As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As Integer
            ' An empty table gives MAX NULL, which ExecuteScalarQuery returns as 0; a failure
            ' gives -1 with sErr set.
            Return ExecuteScalarQuery("SELECT MAX(id) FROM " & sTable, "", conn, trans, sErr)
        End Function

        Public Function GetDataRowFromTable(oID As Object, sTable As String, Optional sIDField As String = "", Optional ByRef sErr As String = "", Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As DataRow
            ' An empty sIDField means "id"; the returned row keeps its DataTable through dr.Table,
            ' which CopyRecord uses to list the columns.
            Dim dt As DataTable = GetDataTableBySQL("SELECT * FROM " & sTable & " WHERE " & If(sIDField = "", "id", sIDField) & "=@id", {NewDbParameter("id", System.Data.DbType.Object, oID)}, conn, trans, sErr)
            ' Nothing both when no row matches and when the query fails; only sErr tells these
            ' apart.
            Return If(dt Is Nothing OrElse dt.Rows.Count = 0, Nothing, dt.Rows(0))
        End Function

        ''' <summary>Inserts one row from parallel lists of columns and values; iNewID receives its id.</summary>
        Public Function InsertRecord(lstColumns As List(Of String), lstValues As List(Of Object), sTable As String, sConnString As String, Optional ByRef iRowsAffected As Integer = 0, Optional ByRef conn As DbConnection = Nothing, Optional ByRef trans As DbTransaction = Nothing, Optional ByRef sErr As String = "", Optional bCloseConn As Boolean = True, Optional ByRef iNewID As Integer = -1) As Boolean
            Dim bOwn As Boolean = False
            Try
                conn = OpenConn(conn, bOwn, sConnString)
                ' Each column name is also used as its parameter name, "@" & column, so names must
                ' be valid parameter names; lstValues must be at least as long as lstColumns.
                Using cmd As DbCommand = NewDbCommand("INSERT INTO " & sTable & " (" & String.Join(",", lstColumns) & ") VALUES (" & String.Join(",", lstColumns.Select(Function(c) "@" & c)) & ")", conn, trans)
                    For i As Integer = 0 To lstColumns.Count - 1
                        AddNewDBParameter(cmd, "@" & lstColumns(i), lstValues(i))
                    Next
                    iRowsAffected = cmd.ExecuteNonQuery()
                End Using
                ' The new id is read on the same connection and transaction right after the
                ' insert; when no id comes back iNewID is -1.
                iNewID = NullToInteger(ScalarValue(SQL_LAST_INSERTED_IDENTITY(conn), Nothing, "", conn, trans), -1)
                Return iRowsAffected > 0
            Catch ex As Exception
                sErr = "Database insert failed: " & ex.Message
                Return False
            Finally
                ' A caller's connection is disposed too when bCloseConn is left True and no
                ' transaction is in use, and the ByRef conn is set to Nothing so the caller does
                ' not reuse it.
                If (bOwn OrElse (bCloseConn AndAlso trans Is Nothing)) AndAlso conn IsNot Nothing Then
                    conn.Dispose()
                    conn = Nothing
                End If
            End Try
        End Function

        Public Function InsertRecord(lstColumns As List(Of String), lstValues As List(Of Object), sTable As String, Optional iRowsAffected As Integer = 0, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "", Optional bCloseConn As Boolean = True, Optional ByRef iNewID As Integer = -1) As Boolean
            ' iRowsAffected, conn and trans are passed by value here, so the row count and the
            ' cleared connection do not reach the caller, though the connection is disposed under
            ' the same rule.
            Return InsertRecord(lstColumns, lstValues, sTable, m_sConnString, iRowsAffected, conn, trans, sErr, bCloseConn, iNewID)
        End Function

        ''' <summary>Updates the rows sWhere (a whole "WHERE ..." clause) selects; rows affected, or -1 with sErr set.</summary>
        Public Function UpdateRecord(lstColumns As List(Of String), lstValues As List(Of Object), sTable As String, sConnString As String, sWhere As String, Optional ByRef iRowsAffected As Integer = 0, Optional ByRef conn As DbConnection = Nothing, Optional ByRef trans As DbTransaction = Nothing, Optional ByRef sErr As String = "", Optional bCloseConn As Boolean = True) As Integer
            Dim bOwn As Boolean = False
            Try
                conn = OpenConn(conn, bOwn, sConnString)
                ' sWhere is appended as given and must include the WHERE keyword; with an empty
                ' sWhere every row of the table is updated.
                Using cmd As DbCommand = NewDbCommand("UPDATE " & sTable & " SET " & String.Join(",", lstColumns.Select(Function(c) c & "=@" & c)) & " " & sWhere, conn, trans)
                    For i As Integer = 0 To lstColumns.Count - 1
                        AddNewDBParameter(cmd, "@" & lstColumns(i), lstValues(i))
                    Next
                    iRowsAffected = cmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                sErr = "Database update failed: " & ex.Message
                ' The ByRef count and the return value both carry -1 on failure.
                iRowsAffected = -1
            Finally
                If (bOwn OrElse (bCloseConn AndAlso trans Is Nothing)) AndAlso conn IsNot Nothing Then
                    conn.Dispose()
                    conn = Nothing
                End If
            End Try
            Return iRowsAffected
        End Function

        ''' <summary>Copies row iSourceID of sTable with the given columns replaced; rows affected, iNewID the new row's id.</summary>
        Public Function CopyRecord(sTable As String, iSourceID As Integer, lstColumns As List(Of String), lstValues As List(Of Object), Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef iNewID As Integer = -1) As Integer
            Dim sErr As String = ""
            ' Reading the source row first also yields the full column list of the table.
            Dim dr As DataRow = GetDataRowFromTable(iSourceID, sTable, "id", sErr, conn, trans)
            If dr Is Nothing Then Return -1
            Dim cols As New List(Of String)
            Dim vals As New List(Of Object)
            For Each col As DataColumn In dr.Table.Columns
                ' id is left out, in any letter case, so the database assigns a new one.
                If col.ColumnName.ToLower() = "id" Then Continue For
                ' Overrides are found by exact, case-sensitive name: with columns id, name and
                ' code and an override of name to "Copy", the new row gets name "Copy" and the
                ' source's code.
                Dim i As Integer = lstColumns.IndexOf(col.ColumnName)
                cols.Add(col.ColumnName)
                vals.Add(If(i >= 0, lstValues(i), If(IsDBNull(dr(col)), Nothing, dr(col))))
            Next
            Dim iRows As Integer = 0
            ' conn Is Nothing as bCloseConn keeps a caller's connection open, while InsertRecord
            ' opens and closes its own when none is given.
            InsertRecord(cols, vals, sTable, m_sConnString, iRows, conn, trans, sErr, conn Is Nothing, iNewID)
            Return iRows
        End Function

        ''' <summary>The id of row oID of sTable when it exists, else of the row named sName, else of a new row named sName; -1 when there is no name.</summary>
        Public Function CreateOrLookupTableRercordFromIDAndName(oID As Object, sName As String, sTable As String, Optional sNameField As String = "name", Optional bIncludeDeleted As Boolean = False, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As Integer
            Dim iID As Integer = NullToInteger(oID, -1)
            ' An id counts only if a row with it exists, checked through GetIDFromField on the id
            ' column; oID 7 with row 7 present returns 7 at once.
            If iID > 0 AndAlso GetIDFromField(iID, sTable, "id", -1, bIncludeDeleted, conn, trans) = iID Then Return iID
            If String.IsNullOrWhiteSpace(sName) Then Return -1
            iID = GetIDFromField(sName, sTable, sNameField, -1, bIncludeDeleted, conn, trans)
            If iID > 0 Then Return iID
            ' created_at and updated_at receive the same instant.
            Dim dtNow As DateTime = modDatabase.UtcNowForDBInsert()
            ' iID, still -1 from the failed lookup, receives the new id through InsertRecord's
            ' iNewID and stays -1 if the insert fails.
            InsertRecord(New List(Of String) From {sNameField, "created_at", "updated_at"}, New List(Of Object) From {sName, dtNow, dtNow}, sTable, m_sConnString, 0, conn, trans, sErr, conn Is Nothing, iID)
            Return iID
        End Function

        ''' <summary>Stores sValue under sKey in a key/value table: updates the row, or inserts it when there is none.</summary>
        Public Function WriteKeyValueString(sTable As String, sKeyField As String, sKey As String, sValueField As String, sValue As String) As Boolean
            ' A lambda builds a fresh parameter list for each statement, so no parameter object
            ' has to sit in two commands.
            Dim lst = Function() New List(Of DbParameter) From {NewDbParameter("key", System.Data.DbType.String, sKey), NewDbParameter("value", System.Data.DbType.String, sValue)}
            Dim iRows As Integer = ExecuteNonQuery("UPDATE " & sTable & " SET " & sValueField & "=@value WHERE " & sKeyField & "=@key", lst())
            ' The insert happens only when the update ran and matched nothing; a failed update
            ' gives -1, so no insert is tried and False is returned.
            If iRows = 0 Then iRows = ExecuteNonQuery("INSERT INTO " & sTable & " (" & sKeyField & "," & sValueField & ") VALUES (@key,@value)", lst())
            Return iRows > 0
        End Function

        ''' <summary>Sets sField to oValue in the rows of sTable matching sWhere.</summary>
        Public Function SetValueInDB(sTable As String, sField As String, oValue As Object, sWhere As String) As Boolean
            ' True whenever the statement ran, even if sWhere matched no row.
            Return ExecuteNonQuery("UPDATE " & sTable & " SET " & sField & "=@value WHERE " & sWhere, {NewDbParameter("value", System.Data.DbType.Object, oValue)}) >= 0
        End Function

        Public Class DBIndexInfo
            Public Name As String
            Public Table As String
            Public Columns As String
            Public Where As String
            Public Unique As Boolean

            ' An empty name becomes idx_<table>_<columns>; sWhere makes a partial index (not on MySQL).
            Public Sub New(sName As String, sTable As String, sColumns As String, Optional sWhere As String = "", Optional bUnique As Boolean = False)
                ' Example: an empty name with table "orders" and columns "customer_id, date" gives
                ' "idx_orders_customer_id_date".
                Name = If(sName = "", "idx_" & sTable & "_" & sColumns.Replace(",", "_").Replace(" ", ""), sName)
                Table = sTable
                Columns = sColumns
                Where = sWhere
                Unique = bUnique
            End Sub
        End Class

        ''' <summary>Creates the index when it does not exist yet.</summary>
        Public Function RunCreateIndex(di As DBIndexInfo, conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
            Dim sIndex As String = "CREATE " & If(di.Unique, "UNIQUE ", "") & "INDEX "
            Dim sOn As String = " ON " & di.Table & " (" & di.Columns & ")" & If(di.Where = "", "", " WHERE " & di.Where)
            Dim sSQL As String
            Select Case If(conn Is Nothing, ConnDbType, ConnType(conn))
                Case DB_TYPES.SQLSERVER
                    ' The existence check looks only at the index name, so an index of that name
                    ' on any table in the database counts as already present.
                    sSQL = "IF NOT EXISTS (SELECT * FROM sys.indexes WHERE name='" & di.Name & "') " & sIndex & di.Name & sOn
                Case DB_TYPES.MYSQL
                    ' MySQL has no CREATE INDEX IF NOT EXISTS, so the name is looked up first; a
                    ' failed lookup gives -1, which is not above 0, and creation goes ahead.
                    If ExecuteScalarQuery("SELECT COUNT(*) FROM information_schema.statistics WHERE table_schema=DATABASE() AND index_name=@name", {NewDbParameter("name", System.Data.DbType.String, di.Name)}, "", conn, trans, sErr) > 0 Then Return True
                    ' The partial-index WHERE part is left out for MySQL.
                    sSQL = sIndex & di.Name & " ON " & di.Table & " (" & di.Columns & ")"
                Case Else
                    ' SQLite, PostgreSQL, ODBC and OLE DB all get the IF NOT EXISTS form, with any
                    ' WHERE part kept.
                    sSQL = sIndex & "IF NOT EXISTS " & di.Name & sOn
            End Select
            Return ExecuteNonQuery(sSQL, Nothing, sErr, conn, trans) >= 0
        End Function

        Private Function TableExists(sTable As String, conn As DbConnection, trans As DbTransaction) As Boolean
            ' sqlite_master also lists indexes, views and triggers, so any object of that name
            ' counts on SQLite; elsewhere the name is compared case-insensitively across all
            ' schemas.
            Dim sSQL As String = If(If(conn Is Nothing, ConnDbType, ConnType(conn)) = DB_TYPES.SQLITE,
                "SELECT COUNT(*) FROM sqlite_master WHERE name=@name",
                "SELECT COUNT(*) FROM information_schema.tables WHERE LOWER(table_name)=LOWER(@name)")
            Return ExecuteScalarQuery(sSQL, {NewDbParameter("name", System.Data.DbType.String, sTable)}, "", conn, trans) > 0
        End Function

        ''' <summary>The CREATE text of a SQLite table or view, or the column names elsewhere; "" when it does not exist.</summary>
        Public Function GetTableSchema(sTable As String, conn As DbConnection, Optional trans As DbTransaction = Nothing) As String
            If If(conn Is Nothing, ConnDbType, ConnType(conn)) = DB_TYPES.SQLITE Then
                ' On SQLite this is the stored CREATE statement of whatever object has that name.
                Return NullToString(ScalarValue("SELECT sql FROM sqlite_master WHERE name=@name", {NewDbParameter("name", System.Data.DbType.String, sTable)}, "", conn, trans))
            End If
            If Not TableExists(sTable, conn, trans) Then Return ""
            Return String.Join(",", GetTableFieldsList(sTable, conn, trans))
        End Function

        Public Function GetTableFieldsList(sTable As String, conn As DbConnection, Optional trans As DbTransaction = Nothing) As List(Of String)
            ' WHERE 1=0 returns no rows, but the filled table still holds the columns; a failed
            ' query gives an empty list.
            Dim dt As DataTable = GetDataTableBySQL("SELECT * FROM " & sTable & " WHERE 1=0", conn, trans)
            Return If(dt Is Nothing, New List(Of String), dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToList())
        End Function

        ' Table versions are kept in the versions table (name, version).
        Private Function GetTableVersion(sTable As String, conn As DbConnection, trans As DbTransaction) As Integer
            ' No versions table yet means version 0, so every table is treated as out of date.
            If Not TableExists("versions", conn, trans) Then Return 0
            ' The version is stored as text and turned into a number here; a missing row also
            ' gives 0.
            Return NullToInteger(ScalarValue("SELECT version FROM versions WHERE name=@name", {NewDbParameter("name", System.Data.DbType.String, sTable)}, "", conn, trans), 0)
        End Function

        Public Function SetTableVersion(sTable As String, sVersion As String, conn As DbConnection, trans As DbTransaction, Optional ByRef sErr As String = "") As Boolean
            ' The versions table is created on first use, inside the same transaction when one is
            ' given.
            If Not TableExists("versions", conn, trans) AndAlso ExecuteNonQuery("CREATE TABLE versions (name VARCHAR(255), version VARCHAR(255))", Nothing, sErr, conn, trans) < 0 Then Return False
            Dim lst = Function() New List(Of DbParameter) From {NewDbParameter("name", System.Data.DbType.String, sTable), NewDbParameter("version", System.Data.DbType.String, sVersion)}
            Dim iRows As Integer = ExecuteNonQuery("UPDATE versions SET version=@version WHERE name=@name", lst(), sErr, conn, trans)
            ' Update first and insert only when no row matched, as WriteKeyValueString does.
            If iRows = 0 Then iRows = ExecuteNonQuery("INSERT INTO versions (name, version) VALUES (@name, @version)", lst(), sErr, conn, trans)
            Return iRows > 0
        End Function

        ''' <summary>A SQLite column list of a CREATE TABLE in the dialect of iType.</summary>
        Private Shared Function TranslateCreateSQL(sColumns As String, iType As DB_TYPES) As String
            ' Column lists are written in SQLite terms, so for SQLite they are used unchanged and
            ' must bring their own parentheses, as CREATE TABLE adds none.
            If iType = DB_TYPES.SQLITE Then Return sColumns
            ' Replacements are plain, case-sensitive substring swaps; other dialects lose COLLATE
            ' NOCASE, and INTEGER(n) becomes INTEGER so the PRIMARY KEY swap below can match.
            Dim s As String = System.Text.RegularExpressions.Regex.Replace(sColumns.Replace(" COLLATE NOCASE", ""), "INTEGER\(\d+\)", "INTEGER")
            Select Case iType
                Case DB_TYPES.MYSQL
                    Return s.Replace("INTEGER PRIMARY KEY", "INT AUTO_INCREMENT PRIMARY KEY").Replace("TICKS", "DATETIME(6)").Replace("BLOB", "LONGBLOB")
                Case DB_TYPES.POSTGRESQL
                    Return s.Replace("INTEGER PRIMARY KEY", "SERIAL PRIMARY KEY").Replace("TICKS", "TIMESTAMP").Replace("BLOB", "BYTEA").Replace("BOOLEAN", "SMALLINT")
                Case Else
                    ' SQL Server, ODBC and OLE DB share these types: "id INTEGER PRIMARY KEY, at
                    ' TICKS, name TEXT" becomes "id INT IDENTITY(1,1) PRIMARY KEY, at DATETIME,
                    ' name NVARCHAR(MAX)"; TEXT is replaced only after a space.
                    Return s.Replace("INTEGER PRIMARY KEY", "INT IDENTITY(1,1) PRIMARY KEY").Replace("TICKS", "DATETIME").Replace("BOOLEAN", "BIT").Replace("BLOB", "VARBINARY(MAX)").Replace(" TEXT", " NVARCHAR(MAX)")
            End Select
        End Function

        ''' <summary>
        ''' Creates sTable from its column list when missing. When its stored version is below iVersion the table is
        ''' rebuilt: the columns it shares with the new layout are copied over (dicRename maps new names to old ones,
        ''' dicDefaults gives SQL for new columns), and the new version is stored.
        ''' </summary>
        Public Function CreateTableIfNecessary(sTable As String, sColumns As String, iVersion As Integer, Optional ByRef sErr As String = "", Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional dicRename As Dictionary(Of String, String) = Nothing, Optional dicDefaults As Dictionary(Of String, String) = Nothing) As Boolean
            Dim bOwn As Boolean = False
            Try
                conn = OpenConn(conn, bOwn)
                ' The dialect follows the connection actually in use, not the stored provider
                ' name.
                Dim iType As DB_TYPES = ConnType(conn)
                Dim sCreate As String = " " & TranslateCreateSQL(sColumns, iType)
                If Not TableExists(sTable, conn, trans) Then
                    If ExecuteNonQuery("CREATE TABLE " & sTable & sCreate, Nothing, sErr, conn, trans) < 0 Then Return False
                    ' A newly created table gets its version recorded at once, so it is not
                    ' rebuilt on the next call.
                    Return SetTableVersion(sTable, iVersion.ToString(), conn, trans, sErr)
                End If
                ' A stored version equal to or above iVersion means nothing to do.
                If GetTableVersion(sTable, conn, trans) >= iVersion Then Return True
                Dim sNew As String = sTable & "_new"
                ' A leftover _new table from an earlier run that stopped partway is dropped before
                ' building again.
                If TableExists(sNew, conn, trans) Then ExecuteNonQuery("DROP TABLE " & sNew, Nothing, sErr, conn, trans)
                If ExecuteNonQuery("CREATE TABLE " & sNew & sCreate, Nothing, sErr, conn, trans) < 0 Then Return False
                Dim lstOld As List(Of String) = GetTableFieldsList(sTable, conn, trans)
                Dim lstTo As New List(Of String), lstFrom As New List(Of String)
                For Each sCol As String In GetTableFieldsList(sNew, conn, trans)
                    ' dicRename maps a new column name to an old one and is used only when that
                    ' old column really exists.
                    Dim sOld As String = If(dicRename Is Nothing, Nothing, dicRename.FirstOrDefault(Function(kv) kv.Key.Equals(sCol, StringComparison.OrdinalIgnoreCase) AndAlso lstOld.Contains(kv.Value, StringComparer.OrdinalIgnoreCase)).Value)
                    If sOld Is Nothing AndAlso lstOld.Contains(sCol, StringComparer.OrdinalIgnoreCase) Then sOld = sCol
                    ' With no old column, a dicDefaults entry supplies an SQL expression, copied
                    ' into the SELECT as written; columns with neither are left out and get the
                    ' table's own default.
                    If sOld Is Nothing AndAlso dicDefaults IsNot Nothing AndAlso dicDefaults.ContainsKey(sCol) Then sOld = dicDefaults(sCol)
                    If sOld Is Nothing Then Continue For
                    lstTo.Add(sCol)
                    lstFrom.Add(sOld)
                Next
                Dim sCopy As String = "INSERT INTO " & sNew & " (" & String.Join(",", lstTo) & ") SELECT " & String.Join(",", lstFrom) & " FROM " & sTable
                ' Example: old columns id and nm, new id, name and flag, dicRename {name: nm},
                ' dicDefaults {flag: "0"} give "INSERT INTO t_new (id,name,flag) SELECT id,nm,0
                ' FROM t"; on SQL Server IDENTITY_INSERT lets the old ids be kept.
                If iType = DB_TYPES.SQLSERVER AndAlso sCreate.Contains("IDENTITY") AndAlso lstTo.Contains("id") Then sCopy = "SET IDENTITY_INSERT " & sNew & " ON; " & sCopy & "; SET IDENTITY_INSERT " & sNew & " OFF"
                If ExecuteNonQuery(sCopy, Nothing, sErr, conn, trans) < 0 Then Return False
                ' The old table is dropped only after the copy succeeds; with no transaction each
                ' step stands on its own, and a stop here leaves both tables in place.
                If ExecuteNonQuery("DROP TABLE " & sTable, Nothing, sErr, conn, trans) < 0 Then Return False
                Dim sRename As String = If(iType = DB_TYPES.SQLSERVER, "EXEC sp_rename '" & sNew & "', '" & sTable & "'", "ALTER TABLE " & sNew & " RENAME TO " & sTable)
                ' SQLite rechecks the views and triggers naming the dropped table at a rename and refuses it; the
                ' legacy rename leaves them naming the table as it was.
                If iType = DB_TYPES.SQLITE Then sRename = "PRAGMA legacy_alter_table=ON; " & sRename & "; PRAGMA legacy_alter_table=OFF"
                If ExecuteNonQuery(sRename, Nothing, sErr, conn, trans) < 0 Then Return False
                ' The new version is stored only after the rename, so a rebuild that failed is
                ' tried again next time.
                Return SetTableVersion(sTable, iVersion.ToString(), conn, trans, sErr)
            Catch ex As Exception
                sErr = ex.Message
                Return False
            Finally
                If bOwn AndAlso conn IsNot Nothing Then conn.Dispose()
            End Try
        End Function

    End Class

End Namespace
