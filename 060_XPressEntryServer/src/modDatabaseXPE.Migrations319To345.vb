' Schema and data migrations numbered 319 to 345, each a private function that takes a connection,
' a transaction and a ByRef error string, and returns True on success with any error text left in
' sErr. Some run on the connection and transaction they are given. Others replace them with a new
' connection built from g_sConn and their own transaction, which they commit or roll back and then
' dispose before returning. Most check table and column presence first, through "SELECT TOP 0"
' schema reads or the metadata catalogs, so a rerun skips work that is already done. Migrations
' 323 and 332 change g_Settings rather than the database, and progress text goes to
' modDatabaseSplashLogCallback.
Imports Microsoft.SqlServer.Management.Smo
Imports System.Data.Common
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Models
Imports Ralvaria.Utilities.modGeneral
Imports System.Runtime.CompilerServices

Partial Module modDatabaseXPE

  ''' <summary>
  ''' Rewrites json_settings for each live reader profile with what ReaderProfileData serializes
  ''' from its row. The names of profiles whose update failed, or whose serialization is blank, are
  ''' gathered and any such name makes the result False. For example, if "Lobby" and "Dock" fail,
  ''' sErr becomes "Failed to update the following reader profiles: Lobby,Dock," with the trailing
  ''' comma.
  ''' </summary>
  Private Function RunMigration319(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
    Dim result As Boolean = True
    ' migrate any json settings from readerprofiles
    Dim dt As DataTable = GetDataTableBySQL("SELECT * FROM reader_profiles WHERE deleted_at IS NULL", conn, trans, sErr)

    Dim failedUpdateProfiles As String = ""
    ' If the query returns Nothing, the migration ends with False before any profile is touched.
    If (dt Is Nothing) Then
      Return False
    End If

    For Each dr As DataRow In dt.Rows
      ' Reset for each row so that one profile's failure is not carried to the next; the overall
      ' outcome is decided only by failedUpdateProfiles after the loop.
      result = True
      Dim readerProfile As New ReaderProfileData(dr)
      Dim jsonSettings As String = readerProfile.SerializedJsonSettings()

      ' only update the record if its stored settings differ
      If jsonSettings <> NullToString(dr("json_settings"), "") Then
        Dim sSQL As String = "UPDATE reader_profiles SET updated_at=NOW(),json_settings=@json_settings WHERE id=@id"
        Dim iRecordsAffected As Integer = ExecuteNonQuery(sSQL, New List(Of DbParameter) From {
        NewDbParameter("json_settings", DbType.String, jsonSettings, g_iConnType),
        NewDbParameter("id", DbType.Int32, readerProfile.id, g_iConnType)}, sErr, conn, Nothing)
        ' Zero affected rows still counts as success; only a negative return marks the profile as
        ' failed.
        result = iRecordsAffected >= 0
      End If
      ' A blank serialization is listed as a failure even when no update ran, for example when the
      ' stored value is also empty.
      If Not result OrElse String.IsNullOrWhiteSpace(jsonSettings) Then
        failedUpdateProfiles &= readerProfile.name & ","
      End If
    Next

    If failedUpdateProfiles <> "" Then
      sErr = "Failed to update the following reader profiles: " & failedUpdateProfiles
      result = False
    End If

    Return result
  End Function

  ''' <summary>
  ''' Turns g_Settings.ShowFreedomReaderForm on only when at least one live reader has a non-empty
  ''' freedom_ip. The function returns True in every case. A query exception is swallowed and leaves
  ''' the count at 0, which turns the form off.
  ''' </summary>
  Private Function RunMigration323(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
    Dim result As Boolean = True
    Dim freedomReaderCount As Integer = 0
    Try
      freedomReaderCount = ExecuteScalarQuery("SELECT COUNT(id) from readers where deleted_at IS NULL and freedom_ip IS NOT NULL and freedom_ip <> ''", "", conn, trans, sErr)
    Catch ex As Exception
    End Try
    If freedomReaderCount > 0 Then
      g_Settings.ShowFreedomReaderForm = True
    Else
      g_Settings.ShowFreedomReaderForm = False
    End If
    Return result
  End Function

  ''' <summary>
  ''' Converts empty strings to NULL in external_id and external_data for every table that has those
  ''' columns, using the caller's connection and transaction. Failures are tracked per table, and
  ''' the failed table names are listed in sErr. An empty or missing table list leaves the result
  ''' True with nothing changed.
  ''' </summary>
  Private Function RunMigration328(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
    Dim result As Boolean = True
    Dim failedTables As String = ""
    Try
      'Get all table names from the database.
      Dim dtTables As DataTable = GetDataTableBySQL(If(g_iConnType = DB_TYPES.SQLITE, "SELECT name AS TABLE_NAME FROM sqlite_master WHERE type='table'", "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES"), conn, trans, sErr)
      If dtTables IsNot Nothing AndAlso dtTables.Rows.Count > 0 Then
        For Each drTbl As DataRow In dtTables.Rows
          result = True
          Dim sTable As String = NullToString(drTbl("TABLE_NAME"), "")
          ' Doubling any "]" keeps the name as one bracketed identifier, so a table called a]b
          ' becomes [a]]b].
          Dim sQuotedTable As String = "[" & sTable.Replace("]", "]]") & "]"
          ' TOP 0 returns no rows but the full column schema, and that schema is used only to test
          ' which columns exist.
          Dim dt As DataTable = GetDataTableBySQL("SELECT TOP 0 * FROM " & sQuotedTable, conn, trans, sErr)
          If dt IsNot Nothing Then
            'Check if the table has an external_id column.
            If dt.Columns.Contains("external_id") Then
              Dim sSQL As String = "UPDATE " & sQuotedTable & " SET external_id = NULL WHERE external_ID = ''"
              ' Any result above -1 counts as success, so a table with no empty external_id values
              ' still passes.
              result = (ExecuteNonQuery(sSQL, sErr, conn, trans, 300) > -1)
            End If
            'Check if the table has an external_data column.
            If dt.Columns.Contains("external_data") Then
              ' The external_data update runs only if the external_id step succeeded or did not
              ' apply, so a table that fails is updated no further.
              If result Then
                Dim sSQL As String = "UPDATE " & sQuotedTable & " SET external_data = NULL WHERE external_data = ''"
                result = (ExecuteNonQuery(sSQL, sErr, conn, trans, 300) > -1)
              End If
            End If
          End If
          If Not result Then
            failedTables &= sTable & ","
          End If
        Next 'drTbl
      End If

      If failedTables <> "" Then
        sErr = "Failed to update the following tables: " & failedTables
        result = False
      End If
    Catch ex As Exception
      result = False
      sErr = GetExceptionText(ex, 25)
    End Try
    Return result
  End Function
  ''' <summary>
  ''' Adds vehicle_id, an INTEGER defaulting to 0, to badge_activities when it is missing. A column
  ''' that is already present counts as success, so a rerun changes nothing. The work runs on a new
  ''' connection and transaction of its own.
  ''' </summary>
  Private Function RunMigration330(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
    'Create vehicle_id column in badge_activities table (if it doesn't already exists)
    Dim Success As Boolean = False
    Try
      'Open database connection.
      conn = NewDBConnection(g_sConn, CType(-1, DB_TYPES))
      conn.Open()

      trans = conn.BeginTransaction()

      Dim sSQL As String = "SELECT TOP 0 * FROM badge_activities"
      Dim dt As DataTable = GetDataTableBySQL(sSQL, conn, trans, sErr)
      dt = GetDataTableBySQL(sSQL, conn, trans, sErr)
      If dt IsNot Nothing Then
        If Not dt.Columns.Contains("vehicle_id") Then
          sSQL = "ALTER TABLE badge_activities ADD vehicle_id INTEGER DEFAULT 0"
          Success = (ExecuteNonQuery(sSQL, sErr, conn, trans, 0) >= 0)
        Else
          Success = True
        End If
      Else
        Success = False
      End If
    Catch ex As Exception
      Success = False
      sErr = ex.Message
    Finally
      ' Commit or rollback happens in Finally, so an exception after BeginTransaction still ends
      ' the transaction before the connection is disposed.
      If trans IsNot Nothing Then
        If Success Then
          trans.Commit()
        Else
          trans.Rollback()
        End If
      End If
      If (trans IsNot Nothing) Then
        trans.Dispose()
        trans = Nothing
      End If
      If (conn IsNot Nothing) Then
        If (conn.State = ConnectionState.Open) Then
          conn.Close()
        End If
        conn.Dispose()
        conn = Nothing
      End If
    End Try
    Return Success
  End Function
  ''' <summary>
  ''' Changes only g_Settings and never the database. The one format named below is replaced by the
  ''' current culture's short date pattern and long time pattern. Under en-US, for example, it
  ''' becomes "M/d/yyyy h:mm:ss tt".
  ''' </summary>
  Private Function RunMigration332(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
    Dim result As Boolean = True
    Try
      'IdzAdvancedDateTimeTextBox have introduced a bug in the updated IdzAdvancedDateTimeTextBox rendering it unable to
      'display timestamps in the forms if the user set the timestamp display format to "MM/dd hh:mm:ss tt" in their settings.
      'This method checks for that predicament and modify the user's timestamp display format setting to remedy that issue.
      If g_Settings.TimestampDisplayFormat = "MM/dd hh:mm:ss tt" Then
        g_Settings.TimestampDisplayFormat = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern & " " & System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.LongTimePattern
      End If
    Catch ex As Exception
      result = False
      sErr = GetExceptionText(ex, 25)
    End Try
    Return result
  End Function
  ''' <summary>
  ''' Drops application_id, record_dirty and record_created from every table that has them, all in
  ''' one transaction on a new connection. Success gates each step, so after the first failure the
  ''' loop keeps running but does nothing more, and the rollback also undoes drops already made in
  ''' earlier tables. Unlike migration 328, an empty or missing table list counts as failure.
  ''' </summary>
  Private Function RunMigration334(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
    'Delete application_id, record_dirty and record_created from all tables
    Dim Success As Boolean = True
    Try
      'Open database connection.
      conn = NewDBConnection(g_sConn, CType(-1, DB_TYPES))
      conn.Open()

      trans = conn.BeginTransaction()

      'Get all table names from the database.
      Dim dtTables As DataTable = GetDataTableBySQL(If(g_iConnType = DB_TYPES.SQLITE, "SELECT name AS TABLE_NAME FROM sqlite_master WHERE type='table'", "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES"), conn, trans, sErr)
      If dtTables IsNot Nothing AndAlso dtTables.Rows.Count > 0 Then
        For Each drTbl As DataRow In dtTables.Rows
          'Check if the current table has an application_id column.
          Dim sTable As String = NullToString(drTbl("TABLE_NAME"), "")
          Dim sQuotedTable As String = "[" & sTable.Replace("]", "]]") & "]"
          Dim dt As DataTable = GetDataTableBySQL("SELECT TOP 0 * FROM " & sQuotedTable, conn, trans, sErr)
          If dt IsNot Nothing Then
            'Delete the application_id column.
            If Success AndAlso dt.Columns.Contains("application_id") Then
              ' Constraints are removed first because SQL Server refuses to drop a column that a
              ' default or other constraint still references.
              Success = RemoveColumnConstraints(sTable, "application_id", conn, trans, sErr)
              If Success Then
                Dim sSQL As String = "ALTER TABLE " & sQuotedTable & " DROP COLUMN application_id"
                Success = (ExecuteNonQuery(sSQL, sErr, conn, trans, 0) > -1)
              End If
            End If
            'Delete the record_dirty column.
            If Success AndAlso dt.Columns.Contains("record_dirty") Then
              Success = RemoveColumnConstraints(sTable, "record_dirty", conn, trans, sErr)
              If Success Then
                Dim sSQL As String = "ALTER TABLE " & sQuotedTable & " DROP COLUMN record_dirty"
                Success = (ExecuteNonQuery(sSQL, sErr, conn, trans, 0) > -1)
              End If
            End If
            'Delete the record_created column.
            If Success AndAlso dt.Columns.Contains("record_created") Then
              Success = RemoveColumnConstraints(sTable, "record_created", conn, trans, sErr)
              If Success Then
                Dim sSQL As String = "ALTER TABLE " & sQuotedTable & " DROP COLUMN record_created"
                Success = (ExecuteNonQuery(sSQL, sErr, conn, trans, 0) > -1)
              End If
            End If
          End If
        Next 'drTbl
      Else
        Success = False
      End If

      ' Commit happens here only on full success; an exception is rolled back in the Catch block,
      ' and Finally then only disposes.
      If Success Then
        trans.Commit()
      Else
        trans.Rollback()
      End If
    Catch ex As Exception
      If trans IsNot Nothing Then trans.Rollback()
      sErr = ex.Message
      Success = False
    Finally
      If trans IsNot Nothing Then
        trans.Dispose()
        trans = Nothing
      End If
      If conn IsNot Nothing AndAlso conn.State <> ConnectionState.Closed Then
        conn.Close()
        conn.Dispose()
        conn = Nothing
      End If
    End Try
    Return Success
  End Function
  ''' <summary>
  ''' Sets up the login model. It creates the logins, user_profiles and logins_ntids tables, copies
  ''' users that have a login into logins, and creates one login per shared email for users without
  ''' a login who have alerts on. It also renames the role columns, copies roles into user_profiles
  ''' with their ids kept, and moves users_ntids rows into logins_ntids. Only the three renames and
  ''' exceptions decide result and so the commit; other failures are only logged. If a connection is
  ''' passed in, Finally still commits or rolls back the given transaction and closes and disposes
  ''' that connection.
  ''' </summary>
  Private Function RunMigration335(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
    Dim result As Boolean = True
    Dim success1 As Boolean = False
    Dim success2 As Boolean = False
    Dim success3 As Boolean = False
    ' Each dictionary maps a column's new name to its existing one and is handed to
    ' CreateTableIfNecessary to rename that column.
    Dim renameUsersProfileIdColumnToRoleId As New Dictionary(Of String, String) From {{"user_profile_id", "role_id"}}
    Dim renameReaderProfilesVisitorProfileIdColumnToVisitorRoleId As New Dictionary(Of String, String) From {{"visitor_profile_id", "visitor_role_id"}}
    Dim renameUdfsProfileIdsColumnToRoleIds As New Dictionary(Of String, String) From {{"user_profile_ids", "role_ids"}}
    modDatabaseSplashLogCallback.Invoke("----------------- START MIGRATION 335 ----------------", False)
    Try
      ' A new connection and transaction are opened only when none was supplied.
      If conn Is Nothing Then
        conn = NewDBConnection(g_sConn, CType(-1, DB_TYPES))
        conn.Open()
        trans = conn.BeginTransaction()
      End If
      modDatabaseSplashLogCallback.Invoke("Creating logins table", False)
      ' Each create runs only if the one before it succeeded, and success1 then gates both copies
      ' of user data into logins.
      success1 = CreateTableIfNecessary("logins", sErr, conn, trans, Nothing, Nothing)
      If success1 Then
        modDatabaseSplashLogCallback.Invoke("Creating user_profiles table", False)
        success1 = CreateTableIfNecessary("user_profiles", sErr, conn, trans, Nothing, Nothing)
      End If
      If success1 Then
        modDatabaseSplashLogCallback.Invoke("Creating login_ntids table", False)
        success1 = CreateTableIfNecessary("logins_ntids", sErr, conn, trans, Nothing, Nothing)
      End If
      If Not success1 Then
        modDatabaseSplashLogCallback.Invoke("Failed to migrate user logins due to being unable to create necessary new tables: " & sErr, False)
      End If
      ' move the relevant users login info into the new logins table
      Dim hasAlertsOnPanic As Boolean = False
      ' alerts_on_panic may not exist in older users tables, so its presence decides what the
      ' alerts query reads for that column.
      Dim dtUsers As DataTable = GetDataTableBySQL("SELECT TOP 0 * FROM users", conn, trans, sErr)
      If dtUsers IsNot Nothing Then
        If dtUsers.Columns.Count > 0 Then
          hasAlertsOnPanic = dtUsers.Columns.Contains("alerts_on_panic")
        End If
      End If

      ' The copy runs only while users still has login, crypted_password and salt, so a database
      ' where those columns are gone skips it.
      If success1 AndAlso dtUsers.Columns.Contains("login") AndAlso dtUsers.Columns.Contains("crypted_password") AndAlso dtUsers.Columns.Contains("salt") Then
        ' Each live user with a non-empty login becomes one login, with its password and salt
        ' copied as they are and user_id linking back to users.id.
        Dim userLoginsSql As String =
        "INSERT INTO logins (username,email,password,salt,encryption_method,role_id,approved_by,user_added,user_id,added_from,is_denied,is_revoked,pw_creation_date,created_at,updated_at,deleted_at)
                          SELECT login,email,crypted_password,salt,0,role_id,-1,1,id,'Central User', 0, 0, NOW(),NOW(),NOW(), NULL FROM users WHERE login IS NOT NULL AND login <> '' AND deleted_at IS NULL"
        If success1 Then
          modDatabaseSplashLogCallback.Invoke("Migrating user logins to logins table", False)
          If ExecuteNonQuery(userLoginsSql, sErr, conn, trans, 0) < 0 Then
            modDatabaseSplashLogCallback.Invoke("Failed to migrate user logins to logins table: " & sErr, False)
          End If
        End If
      End If

      ' Update logins table with users having shared emails
      Dim userLoginAlertsSql As String = $"
        INSERT INTO logins (username,email,password,salt,encryption_method,role_id,approved_by,user_added,user_id,added_from,is_denied,is_revoked,pw_creation_date,alerts_on_muster, alerts_on_rfid, alerts_on_panic, alerts_on_data_manager,created_at,updated_at,deleted_at)
        SELECT email,email,NULL,NULL,0,
        CASE 
            WHEN COUNT(*) = 1 THEN MAX(role_id)
            ELSE 2    
        END AS role_id,
        -1,1,
        CASE 
            WHEN COUNT(*) = 1 THEN MAX(id)
            ELSE -1                          
        END AS user_id, 
        'Central User', 0, 1, NOW(), 
	      CAST(MAX(CAST(alerts_on_muster AS INT)) AS BIT) AS alerts_on_muster,
        CAST(MAX(CAST(alerts_on_rfid AS INT)) AS BIT) AS alerts_on_rfid,{If(hasAlertsOnPanic, "CAST(MAX(CAST(alerts_on_panic AS INT)) AS BIT) AS alerts_on_panic,", "0 as alerts_on_panic,")}CAST(MAX(CAST(alerts_on_data_manager AS INT)) AS BIT) AS alerts_on_data_manager,
	      GETDATE(),
	      GETDATE(),
	      null
        FROM users
        WHERE (login IS NULL OR login = '') AND (email IS NOT NULL AND email <> '') AND (alerts_on_muster <> 0 OR alerts_on_rfid <> 0{If(hasAlertsOnPanic, " OR alerts_on_panic <> 0", "")} OR alerts_on_data_manager <> 0)
        GROUP BY email;
      "
      ' Users without a login but with an email and at least one alert flag are grouped by email,
      ' and each group becomes one login with the email as username, no password and is_revoked
      ' set to 1. A group of one keeps that user's role_id and id; a shared email gets role 2 and
      ' user_id -1. Flags are combined by taking MAX over their integer values. For example, two
      ' users at one address, one with muster alerts and one with rfid alerts, give one login with
      ' role 2, user_id -1, muster 1 and rfid 1.
      If success1 Then
        modDatabaseSplashLogCallback.Invoke("Migrating alert settings from users to logins table", False)
        If ExecuteNonQuery(userLoginAlertsSql, sErr, conn, trans, 0) < 0 Then
          modDatabaseSplashLogCallback.Invoke("Failed to create logins for users with emails and alerts enabled: " & sErr, False)
        End If
      End If

      'change the user_profile_id column name to role_id in the users table
      modDatabaseSplashLogCallback.Invoke("Renaming user column role_id to user_profile_id", False)
      ' Only these rename results set result, so they alone decide whether Finally commits or
      ' rolls back.
      result = CreateTableIfNecessary("users", sErr, conn, trans, renameUsersProfileIdColumnToRoleId, Nothing)
      If result Then
        modDatabaseSplashLogCallback.Invoke("Renaming reader_profiles column visitor_role_id to visitor_profile_id", False)
        result = CreateTableIfNecessary("reader_profiles", sErr, conn, trans, renameReaderProfilesVisitorProfileIdColumnToVisitorRoleId, Nothing)
      End If
      If result Then
        modDatabaseSplashLogCallback.Invoke("Renaming user column user_profile_id to role_id", False)
        result = CreateTableIfNecessary("udfs", sErr, conn, trans, renameUdfsProfileIdsColumnToRoleIds, Nothing)
      End If

      ' migrate roles into the new user_profiles table
      Dim dtRoles As DataTable = GetDataTableBySQL("SELECT TOP 0 * FROM roles", conn, trans, sErr)
      ' Roles are copied only while roles still has badge_layout_id and can_login_handheld.
      If dtRoles.Columns.Contains("badge_layout_id") AndAlso dtRoles.Columns.Contains("can_login_handheld") Then
        modDatabaseSplashLogCallback.Invoke("Adding relevant roles to user_profiles table", False)
        ' IDENTITY_INSERT lets each role keep its id as the user_profiles id, so role_id values
        ' already stored in users and logins still point at the same profile. The is_admin value
        ' from roles becomes is_handheld_admin. SQLite takes a given id as it is.
        Dim sSQLSetIdentityInsert As String = "SET IDENTITY_INSERT user_profiles ON"
        success2 = g_iConnType = DB_TYPES.SQLITE OrElse ExecuteNonQuery(sSQLSetIdentityInsert, sErr, conn, trans, 0) >= 0
        Dim sSQL As String =
        "INSERT INTO user_profiles (id,name,badge_layout_id,can_login_handheld,is_handheld_admin, created_at,updated_at,deleted_at)
        Select id,name,badge_layout_id,can_login_handheld,is_admin, NOW(),NOW(), NULL FROM roles WHERE deleted_at IS NULL"
        If success2 Then
          success2 = ExecuteNonQuery(sSQL, sErr, conn, trans, 0) >= 0
        End If
        sSQLSetIdentityInsert = "SET IDENTITY_INSERT user_profiles OFF"
        ' OFF is sent whether or not the insert succeeded, and its result is not checked. SQL
        ' Server allows IDENTITY_INSERT ON for only one table per session at a time.
        If g_iConnType <> DB_TYPES.SQLITE Then ExecuteNonQuery(sSQLSetIdentityInsert, sErr, conn, trans, 0)
        If Not success2 Then
          modDatabaseSplashLogCallback.Invoke("Failed to migrate roles to user_profiles table: " & sErr, False)
        End If
      End If

      ' check if the users_ntid table still exists, which it may not in cases where migrations were not run
      Dim users_ntidsTableExists As DataRowCollection = GetDataRowsBySQL(String.Format(If(g_iConnType = DB_TYPES.SQLITE, "SELECT * FROM sqlite_master WHERE type='table' AND name = '{0}'", "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = N'{0}'"), "users_ntids"), conn, trans, sErr, -1)
      ' The table name is formatted into a metadata query, and any returned row means users_ntids
      ' still exists.
      If users_ntidsTableExists.Count > 0 Then
        ' migrate ntids from users_ntids into logins_ntids
        Dim loginNtidsSql As String =
          "INSERT INTO logins_ntids (login_id,ntid,sid,updated_at,created_at)
        SELECT logins.id,ntid,sid,NOW(),NOW() FROM users_ntids 
        INNER JOIN logins ON logins.user_id = users_ntids.user_id
        WHERE ntid IS NOT NULL AND ntid <> '' AND users_ntids.deleted_at IS NULL;"
        modDatabaseSplashLogCallback.Invoke("Migrating user_ntids to login_ntids", False)
        success3 = ExecuteNonQuery(loginNtidsSql, sErr, conn, trans, 0) >= 0
      End If
      ' drop the users_ntids table
      If g_iConnType = CType(0, DB_TYPES) Then
        ' For connection type 0 the table is dropped with IF EXISTS whatever success3 is. Other
        ' types drop it only after the copy succeeded. When users_ntids is absent, success3 stays
        ' False and the failure message below is logged, but result is unaffected.
        Dim sSql As String = "DROP TABLE IF EXISTS users_ntids"
        ExecuteNonQuery(sSql, sErr, conn, trans, 0)
      ElseIf success3 AndAlso users_ntidsTableExists.Count > 0 Then
        modDatabaseSplashLogCallback.Invoke("Removing old users_ntids table", False)
        Dim sSql As String = "DROP TABLE users_ntids"
        success3 = ExecuteNonQuery(sSql, sErr, conn, trans, 0) >= 0
      End If
      If Not success3 Then
        modDatabaseSplashLogCallback.Invoke("Failed to migrate users_ntids to logins_ntids: " & sErr, False)
      End If
    Catch ex As Exception
      result = False
      sErr = ex.Message
    Finally
      ' The commit follows result only, so it happens even when success1, success2 or success3 is
      ' False.
      If trans IsNot Nothing Then
        If result Then
          trans.Commit()
        Else
          trans.Rollback()
        End If
      End If
      If trans IsNot Nothing Then
        trans.Dispose()
        trans = Nothing
      End If
      If conn IsNot Nothing Then
        If (conn.State = ConnectionState.Open) Then
          conn.Close()
        End If
        conn.Dispose()
        conn = Nothing
      End If
    End Try
    modDatabaseSplashLogCallback.Invoke("----------------- END MIGRATION 335 ----------------", False)
    Return result
  End Function
  ''' <summary>
  ''' Adds is_handheld_admin as a BIT defaulting to 0 and NOT NULL to user_profiles when it is
  ''' missing, then sets it to 1 on the Admin profile. The work runs on a new connection and
  ''' transaction of its own.
  ''' </summary>
  Private Function RunMigration337(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
    'Add is_handheld_admin column to user_profiles table (if it doesn't already exist) and set it for the Admin profile
    Dim Success As Boolean = True
    Try
      'Open database connection.
      conn = NewDBConnection(g_sConn, CType(-1, DB_TYPES))
      conn.Open()

      trans = conn.BeginTransaction()

      'Add the is_handheld_admin column to the user_profiles table (if it doesn't already exist).
      If Success Then
        ' TOP 1 still returns the column schema when user_profiles is empty, so the column check
        ' works on an empty table.
        Dim sSQL As String = "Select TOP 1 * FROM user_profiles"
        Dim dt As DataTable = GetDataTableBySQL(sSQL, conn, trans, sErr)
        Dim sSQLUpdate As String
        If dt IsNot Nothing Then
          If Not dt.Columns.Contains("is_handheld_admin") Then
            If Success Then
              sSQLUpdate = "ALTER TABLE user_profiles ADD is_handheld_admin BIT DEFAULT 0 NOT NULL"
              Success = (ExecuteNonQuery(sSQLUpdate, sErr, conn, trans, 0) >= 0)
            End If
          End If
        Else
          Success = False
        End If

        'Set is_handheld_admin to be true in the user_profiles table for the admin user.
        If Success Then
          ' The schema is read again so that a column added just above is seen before the update
          ' that uses it.
          dt = GetDataTableBySQL(sSQL, conn, trans, sErr)
          If dt IsNot Nothing Then
            If dt.Columns.Contains("is_handheld_admin") Then
              If Success Then
                ' Both id 1 and the name 'Admin' must match, so a profile with another id or name
                ' is left alone; zero updated rows still counts as success.
                sSQLUpdate = "UPDATE user_profiles Set is_handheld_admin = 1, updated_at = NOW() WHERE id = 1 And name = 'Admin'"
                Success = (ExecuteNonQuery(sSQLUpdate, sErr, conn, trans, 0) >= 0)
              End If
            End If
          Else
            Success = False
          End If
        End If
      Else
        Success = False
      End If


      If Success Then
        trans.Commit()
      Else
        trans.Rollback()
      End If
      ' trans is cleared after the commit or rollback, so the rollback in Finally runs only when
      ' an exception skipped these lines.
      trans.Dispose()
      trans = Nothing
    Catch ex As Exception
      Success = False
      sErr = ex.Message
    Finally
      If trans IsNot Nothing Then
        trans.Rollback()
        trans.Dispose()
        trans = Nothing
      End If
      If conn IsNot Nothing Then
        If (conn.State = ConnectionState.Open) Then
          conn.Close()
        End If
        conn.Dispose()
        conn = Nothing
      End If
    End Try

    Return Success
  End Function
  'Delete unique constraints from fields used in login table.
  Private Function RunMigration343(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
    ' Drops the users_first_name, users_last_name and users_mi indexes from users through SQL
    ' Server's sys.indexes catalog; the IF EXISTS guard makes a rerun harmless. The returned
    ' counts are not inspected, so Success turns False only on an exception.
    Dim Success As Boolean = True
    Try
      'Open database connection.
      conn = NewDBConnection(g_sConn, CType(-1, DB_TYPES))
      conn.Open()
      trans = conn.BeginTransaction()

      Dim sSQL As String = "
IF EXISTS (SELECT 1 FROM sys.indexes WHERE name = 'users_first_name' AND object_id = OBJECT_ID('users'))
BEGIN
    DROP INDEX users_first_name ON users;    
END"
      ' Each drop is a separate batch, so a missing index only skips its own drop.
      ExecuteNonQuery(sSQL, sErr, conn, trans, 0)
      sSQL = "
IF EXISTS (SELECT 1 FROM sys.indexes WHERE name = 'users_last_name' AND object_id = OBJECT_ID('users'))
BEGIN
    DROP INDEX users_last_name ON users;    
END"
      ExecuteNonQuery(sSQL, sErr, conn, trans, 0)
      sSQL = "
IF EXISTS (SELECT 1 FROM sys.indexes WHERE name = 'users_mi' AND object_id = OBJECT_ID('users'))
BEGIN
    DROP INDEX users_mi ON users;    
END"
      ExecuteNonQuery(sSQL, sErr, conn, trans, 0)

      If Success Then
        trans.Commit()
      Else
        trans.Rollback()
      End If

      ' Cleared here so that Finally rolls back only when an exception left the transaction open.
      trans.Dispose()
      trans = Nothing
    Catch ex As Exception
      Success = False
      sErr = ex.Message
    Finally
      If trans IsNot Nothing Then
        trans.Rollback()
        trans.Dispose()
        trans = Nothing
      End If

      If conn IsNot Nothing Then
        If (conn.State = ConnectionState.Open) Then
          conn.Close()
        End If
        conn.Dispose()
        conn = Nothing
      End If
    End Try

    Return Success
  End Function
  ''' <summary>
  ''' Creates reader_status and fills it with the sync state of live readers that have a non-empty
  ''' guid, then drops those three columns from readers. The copy and drops run only while readers
  ''' still has all three columns, so a rerun does nothing beyond the create. If the insert fails,
  ''' it is logged and the columns stay, but Success remains True, so the new table is still
  ''' committed.
  ''' </summary>
  Private Function RunMigration345(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
    'Alter readers and create reader_status table
    Dim Success As Boolean = True
    Try
      'Open database connection.
      conn = NewDBConnection(g_sConn, CType(-1, DB_TYPES))
      conn.Open()

      trans = conn.BeginTransaction()

      'Create the reader_status table.
      modDatabaseSplashLogCallback.Invoke("Creating table reader_status", False)
      Success = CreateTableIfNecessary("reader_status", sErr, conn, trans, Nothing, Nothing)

      If Success Then
        Dim sSQL As String = "SELECT TOP 0 * FROM readers"
        Dim dt As DataTable = GetDataTableBySQL(sSQL, conn, trans, sErr)
        If dt IsNot Nothing AndAlso dt.Columns.Contains("last_synced_at") AndAlso dt.Columns.Contains("last_sync_version") AndAlso dt.Columns.Contains("last_ip_address") Then
          ' Each status row reuses the reader's id and starts with is_online 0, keeping the
          ' reader's own created_at and updated_at values.
          sSQL = "INSERT INTO reader_status (id, last_synced_at, last_sync_version, last_ip_address, is_online, created_at,updated_at) 
                SELECT id,last_synced_at, last_sync_version, last_ip_address, 0,created_at,updated_at from readers where deleted_at IS NULL and guid is not null and guid <> ''"

          modDatabaseSplashLogCallback.Invoke("Inserting handheld records into reader_status", False)
          If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) >= 0 Then
            If Success Then
              ' The drops are chained, so the first failure stops the rest, and Finally's rollback
              ' then also removes the copied rows and the new table.
              sSQL = "ALTER TABLE readers DROP COLUMN last_synced_at"
              Success = (ExecuteNonQuery(sSQL, sErr, conn, trans, 0) > -1)
            End If
            If Success Then
              sSQL = "ALTER TABLE readers DROP COLUMN last_sync_version"
              Success = (ExecuteNonQuery(sSQL, sErr, conn, trans, 0) > -1)
            End If
            If Success Then
              sSQL = "ALTER TABLE readers DROP COLUMN last_ip_address"
              Success = (ExecuteNonQuery(sSQL, sErr, conn, trans, 0) > -1)
            End If
          Else
            modDatabaseSplashLogCallback.Invoke("Failed to create reader_status entries: " & sErr, False)
          End If
        End If
      End If
    Catch ex As Exception
      Success = False
      sErr = ex.Message
    Finally
      ' Commit or rollback is decided here in Finally from Success, covering both the normal path
      ' and an exception.
      If trans IsNot Nothing Then
        If Success Then
          trans.Commit()
        Else
          trans.Rollback()
        End If
        trans.Dispose()
        trans = Nothing
      End If
      If conn IsNot Nothing Then
        If (conn.State = ConnectionState.Open) Then
          conn.Close()
        End If
        conn.Dispose()
        conn = Nothing
      End If
    End Try
    ' Only the end marker is logged here; the creation message above is the first log line from
    ' this migration.
    modDatabaseSplashLogCallback.Invoke("----------------- END MIGRATION 345 ----------------", False)

    Return Success
  End Function
End Module
