' Builds a text message about one user by running a configured SQL query and joining the first
' column of each result row, one row per line. The user id replaces the SCANNED_USER_ID
' placeholder or, if that is absent, is appended as a WHERE clause on users.id. When the global
' connection type is not SQLite, a throwaway in-memory SQLite database is first created with the
' schema below and then disposed, and a failure there makes MakeMessage return an empty string.
' RemoveColonSpace then tidies the text by dropping lines that hold only a colon.
Imports System.Data.Common
Imports System.Data.SQLite
Imports Ralvaria.DatabaseSync

Public Module modMakeMessage
    ''' <summary>
    ''' Whitespace trimmed from both ends of the incoming query, so a query made only of these
    ''' characters yields an empty message.
    ''' </summary>
    Public g_tcWhite() As Char = {" ", vbCr, vbTab, vbLf}
    ''' <summary>
    ''' Characters stripped from both ends on each RemoveColonSpace pass.
    ''' </summary>
    Dim tcRemoveColonSpace() As Char = {":", vbCr, vbLf, " "}

    Public Function MakeMessage(iUserID As Integer, sSQL As String) As String
        'For now all messages deal with one user only
        Dim sMessage As String = ""
        sSQL = sSQL.Trim(g_tcWhite)
        If sSQL = "" Then
            Return sMessage
        End If

        Dim sErr As String = ""
        If g_iConnType <> DB_TYPES.SQLITE Then
            Dim conn As Object = NewDBConnection("Data Source=:memory:", DB_TYPES.SQLITE)
            conn.open()
            Dim bSuccess As Boolean = CreateSQLiteTables(conn, sErr)
            conn.Dispose()
            If Not bSuccess Then
                Return ""
            End If
        End If

        If sSQL.Contains("SCANNED_USER_ID") Then
            sSQL = sSQL.Replace("SCANNED_USER_ID", iUserID)
        Else
            ' Without the placeholder, the query must end where a WHERE clause can follow; for
            ' example, "SELECT first_name FROM users" becomes "SELECT first_name FROM users WHERE
            ' users.id = 7".
            sSQL = sSQL & " WHERE users.id = " & iUserID
        End If

        Dim dr As DataRowCollection = GetDataRowsBySQL(sSQL)
        ' A Nothing result is raised as an SQLiteException, while an empty row set simply gives an
        ' empty message.
        If dr Is Nothing Then
            Throw New SQLiteException("Bad SQL in MakeMessage Query")
        End If
        For Each r As DataRow In dr
            sMessage &= RemoveColonSpace(r(0).ToString) & vbCrLf
        Next

        sMessage = RemoveColonSpace(sMessage)

        Return sMessage
    End Function

    ''' <summary>
    ''' Repeats until a pass changes nothing. Each pass replaces a line holding only ": " or " : "
    ''' with a single line break and trims colons, spaces, CR and LF from both ends. Example: "Name:
    ''' Ann" CRLF ": " CRLF "Co: X" becomes "Name: Ann" CRLF "Co: X".
    ''' </summary>
    Function RemoveColonSpace(s As String) As String
        Dim sold As String = ""
        Do While s <> sold
            sold = s
            s = s.Replace(vbCrLf & ": " & vbCrLf, vbCrLf).Replace(vbCrLf & " : " & vbCrLf, vbCrLf).Trim(tcRemoveColonSpace)
        Loop
        Return s
    End Function

    'Creates tables in SQLite database
    Private Function CreateSQLiteTables(conn As DbConnection, ByRef sErr As String)
        ' Issues one CREATE TABLE per schema entry on conn and stops at the first error left in
        ' sErr. A missing or empty schema returns False. Hashtable order is not defined, so the
        ' tables may be created in any order.
        Dim bSuccess = False
        Dim tables As Hashtable = GetSQLiteTableSchema()
        If Not tables Is Nothing Then
            Dim queryFormat As String = "CREATE TABLE {0} {1} "
            For Each table As DictionaryEntry In tables
                Dim sSQL As String = String.Format(queryFormat, table.Key, table.Value)
                ExecuteNonQuery(sSQL, sErr, conn)
                bSuccess = (sErr = "")
                If Not bSuccess Then
                    Exit For
                End If
            Next
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Maps each of the five table names to its column list. COLLATE NOCASE makes SQLite compare
    ''' last names, badge numbers, and role and company names without regard to case.
    ''' </summary>
    Private Function GetSQLiteTableSchema() As Hashtable
        Dim tables As New Hashtable

        tables("users") = "(id INTEGER PRIMARY KEY," &
                          "first_name VARCHAR(30)," &
                          "mi VARCHAR(5)," &
                          "last_name VARCHAR(30) COLLATE NOCASE," &
                          "role_id INTEGER," &
                          "badge_no VARCHAR(50) COLLATE NOCASE," &
                          "alternate_badge_no VARCHAR(50) COLLATE NOCASE," &
                          "employee_no VARCHAR(25)," &
                          "picture VARCHAR(55)," &
                          "company_id INTEGER," &
                          "host_id INTEGER," &
                          "telephone VARCHAR(25) DEFAULT ''," &
                          "telephone_cell VARCHAR(25) DEFAULT ''," &
                          "email VARCHAR(55) DEFAULT ''," &
                          "updated_at TICKS," &
                          "is_visitor BOOLEAN," &
                          "is_host BOOLEAN, " &
                          "start_date TICKS, " &
                          "end_date TICKS, " &
                          "watch_list_id INTEGER(11)," &
                          "last_form_field_response TICKS, " &
                          "created_locally BOOLEAN, " &
                          "deleted_at TICKS)"

        tables("udfs") = "(id INTEGER PRIMARY KEY, " &
                         "name VARCHAR(50), " &
                         "deleted_at TICKS)"

        tables("users_udfs") = "(id INTEGER PRIMARY KEY, " &
                               "user_id INTEGER, " &
                               "udf_id INTEGER, " &
                               "value VARCHAR(255), " &
                               "created_locally BOOLEAN DEFAULT 0, " &
                               "deleted_at TICKS)"

        tables("roles") = "(id INTEGER PRIMARY KEY, " &
                          "name VARCHAR(255) COLLATE NOCASE, " &
                          "is_admin BOOLEAN DEFAULT 0, " &
                          "can_login BOOLEAN DEFAULT 0, " &
                          "deleted_at TICKS)"

        tables("companies") = "(id INTEGER PRIMARY KEY, " &
                              "name VARCHAR(255) COLLATE NOCASE, " &
                              "deleted_at TICKS)"

        Return tables
    End Function


End Module
