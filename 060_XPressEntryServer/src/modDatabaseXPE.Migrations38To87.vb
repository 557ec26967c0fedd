' Holds the server database migrations numbered 38 to 87. Each is a Private function taking a
' connection, a transaction and a ByRef error string, and it reports success as a Boolean; 78
' returns the same value boxed as Object. All but 86 first log a localized "running migration"
' status with their number. Most ignore the connection and transaction passed in: they either open
' their own connection from g_sConn or pass Nothing to the shared helpers, and because those
' parameters are ByVal, reassigning them never reaches the caller. A typical migration checks that
' GetTableSchema returns a non-empty schema, calls CreateTableIfNecessary, and then runs data
' updates on that table.
Option Explicit On
Imports System.Data.Common
Imports System.Data.SQLite
Imports XPressEntryServer.modXpressEntry
Imports Ralvaria.Utilities
Imports Ralvaria.Models
Imports Ralvaria.RFID
Imports Ralvaria.Encryption
Imports Ralvaria.DatabaseSync.modDatabase
Imports XPressEntryAPIServiceInterface

Partial Module modDatabaseXPE

#Region "V3 Migrations"

    ''' <summary>
    ''' Makes sure the alerts table exists, inside a transaction on a connection this method opens
    ''' itself. If an exception occurs, the Catch block rolls back, disposes and sets trans and conn
    ''' to Nothing, so the Finally block finds nothing to commit. On success the Finally block
    ''' commits and closes. Failure is reported through sErr and a False result.
    ''' </summary>
    Private Function RunMigration38(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 38", True)
        Try
            ' Replaces the conn and trans arguments with a fresh connection and transaction. The
            ' caller's objects are not affected.
            conn = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
            conn.Open()
            trans = conn.BeginTransaction()

            CreateTableIfNecessary("alerts", sErr, conn, trans, Nothing, Nothing)

        Catch ex As Exception
            If trans IsNot Nothing Then
                trans.Rollback()
                trans.Dispose()
                trans = Nothing
            End If
            If conn IsNot Nothing Then
                conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
            sErr = ex.Message
            Return False
        Finally
            ' Commits only when the Catch block has not already cleared trans. That is the normal
            ' path, and it also covers a Return False taken inside the Try block.
            If trans IsNot Nothing Then
                trans.Commit()
                trans.Dispose()
                trans = Nothing
            End If
            If conn IsNot Nothing Then
                conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        ' Reached only when no exception was caught.
        Return True
    End Function

    ''' <summary>
    ''' Copies the old synchronizer_from_service setting into synchronizer_method, storing "1" when
    ''' the old value is the string "True" and "0" otherwise. Example: an old value of "True" gives
    ''' "1", while a missing row or a DBNull gives "0".
    ''' </summary>
    Private Function RunMigration40(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 40", True)
        Try
            conn = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
            conn.Open()
            trans = conn.BeginTransaction()

            ' Returning here still runs the Finally block, which commits the empty transaction and
            ' closes the connection.
            If GetTableSchema("settings", conn) = "" Then
                Return False
            End If

            Dim sql As String = ""
            Dim value As Object = DBNull.Value

            ' The table helper runs in the same transaction, before the setting row is read and
            ' written.
            CreateTableIfNecessary("settings", sErr, conn, trans, Nothing, Nothing)

            Dim rows As DataRowCollection
            Dim param As DbParameter

            ' Only the first matching row is used. If there is no row, value stays DBNull.Value
            ' and the result is "0".
            rows = GetDataRowsBySQL("SELECT * FROM settings WHERE name='synchronizer_from_service'", conn, trans, "", -1)
            If rows.Count > 0 Then
                value = rows(0)("value")
            End If

            ' Chooses between INSERT and UPDATE so that exactly one synchronizer_method row is
            ' written, whether or not such a row already exists.
            If ExecuteScalarQuery("SELECT COUNT(*) FROM settings WHERE name='synchronizer_method'", "", conn, trans, "") = 0 Then
                sql = "INSERT INTO settings (value,name,updated_at) VALUES (@setting_value,'synchronizer_method',NOW())"
            Else
                sql = "UPDATE settings SET updated_at=NOW(), value=@setting_value WHERE name='synchronizer_method' "
            End If

            ' Passes the text through SQL_NOW with this connection before the command is built, so
            ' the NOW() calls in both variants go through that helper.
            sql = SQL_NOW(sql, conn)
            param = NewDbParameter("setting_value", DbType.String, Nothing, -1)
            Dim cmd As DbCommand = NewDbCommand(sql, conn, trans)

            ' The DBNull check comes first, so NullToString is only asked to compare a real value
            ' with "True".
            If value IsNot DBNull.Value AndAlso NullToString(value, "") = "True" Then
                param.Value = "1"
            Else
                param.Value = "0"
            End If

            cmd.Parameters.Add(param)
            cmd.Prepare()
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            If trans IsNot Nothing Then
                trans.Rollback()
                trans.Dispose()
                trans = Nothing
            End If
            ' Unlike migration 38, this Catch block leaves conn set, so the Finally block still
            ' closes and disposes it.
            sErr = ex.Message
            Return False
        Finally
            If trans IsNot Nothing Then
                trans.Commit()
                trans.Dispose()
                trans = Nothing
            End If
            If conn IsNot Nothing Then
                ' Closes only an open connection, because Open itself may be what failed.
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        ' Reached only when no rollback was made.
        Return True
    End Function

    ''' <summary>
    ''' Makes sure the users table exists, using the same open, transaction, commit-or-rollback
    ''' pattern as migration 40.
    ''' </summary>
    Private Function RunMigration41(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 41", True)
        Try
            conn = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
            conn.Open()
            trans = conn.BeginTransaction()

            CreateTableIfNecessary("users", sErr, conn, trans, Nothing, Nothing)

        Catch ex As Exception
            If trans IsNot Nothing Then
                trans.Rollback()
                trans.Dispose()
                trans = Nothing
            End If
            sErr = ex.Message
            Return False
        Finally
            If trans IsNot Nothing Then
                trans.Commit()
                trans.Dispose()
                trans = Nothing
            End If
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Creates the settings table if needed, then rebuilds the global g_Settings from the
    ''' connection string and connection type. It then fills the four UDF names NCUDF1 to NCUDF4 as
    ''' TextBox fields, taking each name from the first non-deleted user that has a non-empty
    ''' user_field_name_N.
    ''' </summary>
    Private Function RunMigration43(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 43", True)
        Try
            ' Passes Nothing for the connection and transaction, so the helper works without any
            ' connection or transaction from this method.
            CreateTableIfNecessary("settings", sErr, Nothing, Nothing, Nothing, Nothing)

            ' Replaces the global settings object. Any UDF slot that the loop below does not set
            ' keeps whatever value the new cProgramSettings gives it.
            g_Settings = New cProgramSettings(New cDb(g_sConn, cDb.GetDbConnNameType(g_iConnType)))

            For i As Integer = 1 To 4
                ' Example: for i = 2 the query reads user_field_name_2 AS udf, filters out NULL
                ' and empty values and deleted users, and takes one row. That filter is why CStr
                ' below never sees DBNull.
                Dim sql As String = "SELECT user_field_name_" & i & " as udf from users where users.user_field_name_" & i & " IS NOT NULL and user_field_name_" & i & " <> '' AND users.deleted_at IS NULL LIMIT 1"
                Dim rows As DataRowCollection
                rows = GetDataRowsBySQL(sql, Nothing, Nothing, "", -1)
                If rows IsNot Nothing AndAlso rows.Count > 0 Then
                    Select Case i
                        Case 1
                            g_Settings.NCUDF1 = New UDFWithType(CStr(rows(0)("udf")), UDFWithType.UDF_TYPES.TextBox)
                        Case 2
                            g_Settings.NCUDF2 = New UDFWithType(CStr(rows(0)("udf")), UDFWithType.UDF_TYPES.TextBox)
                        Case 3
                            g_Settings.NCUDF3 = New UDFWithType(CStr(rows(0)("udf")), UDFWithType.UDF_TYPES.TextBox)
                        Case 4
                            g_Settings.NCUDF4 = New UDFWithType(CStr(rows(0)("udf")), UDFWithType.UDF_TYPES.TextBox)
                    End Select
                End If
            Next

        Catch ex As Exception
            sErr = ex.Message
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Renames this machine's own reader from the plain "Server Reader" to "Server Reader : "
    ''' followed by the computer name. The reader is matched by its guid, which equals the device
    ''' id. The result of the UPDATE is not checked, so the method returns True whenever the readers
    ''' table exists.
    ''' </summary>
    Private Function RunMigration44(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 44", True)

        If GetTableSchema("readers", Nothing) = "" Then
            Return False
        End If

        Dim deviceId As String = DeviceManagement.GetDeviceId()
        ' Single quotes are doubled so the machine name and device id stay inside their SQL
        ' literals. For example, AB'C becomes AB''C. The name='Server Reader' condition means a
        ' reader that was already renamed is not touched again.
        Dim stmt As String = "UPDATE readers set name='Server Reader : " & Replace(My.Computer.Name, "'", "''") & "', updated_at=NOW() WHERE guid='" & Replace(deviceId, "'", "''") & "' and deleted_at IS NULL and name='Server Reader'"
        ExecuteNonQuery(stmt, "", Nothing, Nothing, 0)

        Return True
    End Function

    ''' <summary>
    ''' The only check is that the settings table exists. A missing table returns False; otherwise
    ''' the method makes no change.
    ''' </summary>
    Private Function RunMigration50(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 50", True)

        If GetTableSchema("settings", Nothing) = "" Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Calls CleanUpInvalidDateTimes once the settings table is confirmed to exist.
    ''' </summary>
    Private Function RunMigration54(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 54", True)

        If GetTableSchema("settings", Nothing) = "" Then
            Return False
        End If

        CleanUpInvalidDateTimes()

        Return True
    End Function

    ''' <summary>
    ''' Renumbers RFID readers of the unknown type. Rows whose rfid_reader_type_id equals the ID of
    ''' the reader_types row named after RFID_READER_TYPES.UNKNOWN get the enum's integer value
    ''' instead.
    ''' </summary>
    Private Function RunMigration56(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 56", True)

        If GetTableSchema("rfid_readers", Nothing) = "" Then
            Return False
        End If

        ' The subquery finds the type id by name, so this update depends on the reader_types table
        ' holding that exact name.
        Dim stmt As String = "UPDATE rfid_readers set rfid_reader_type_id=" & CInt(RFID_READER_TYPES.UNKNOWN) & " WHERE rfid_reader_type_id=(SELECT ID from reader_types where name='" & Replace(GetReaderTypeName(RFID_READER_TYPES.UNKNOWN), "'", "''") & "')"
        ExecuteNonQuery(stmt, "", Nothing, Nothing, 0)

        Return True
    End Function

    ''' <summary>
    ''' Marks every zone that is neither outside nor a muster point as a hazard area.
    ''' </summary>
    Private Function RunMigration58(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 58", True)

        If GetTableSchema("zones", Nothing) = "" Then
            Return False
        End If

        ' CreateTableIfNecessary is called before the UPDATE that writes is_hazard_area, and its
        ' error text is discarded.
        CreateTableIfNecessary("zones", "", Nothing, Nothing, Nothing, Nothing)

        Dim stmt As String = "UPDATE zones set is_hazard_area=1 WHERE zone_outside=0 and is_muster_point=0"
        ExecuteNonQuery(stmt, "", Nothing, Nothing, 0)

        Return True
    End Function

    ''' <summary>
    ''' Fills badge_activities.user_name with the user's first and last name joined by a space.
    ''' Example: "Ann" and "Lee" give "Ann Lee".
    ''' </summary>
    Private Function RunMigration59(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 59", True)

        If GetTableSchema("zones", Nothing) = "" Then
            Return False
        End If

        CreateTableIfNecessary("badge_activities", "", Nothing, Nothing, Nothing, Nothing)

        ' The correlated subquery runs once per row. A row with no matching user gets NULL, and in
        ' SQL a NULL first_name or last_name also makes the whole concatenation NULL.
        Dim stmt As String = "UPDATE badge_activities set user_name =(select first_name || ' ' || last_name from users where users.id=badge_activities.user_id)"
        ExecuteNonQuery(stmt, "", Nothing, Nothing, 0)

        Return True
    End Function

    ''' <summary>
    ''' Stamps updated_at with the current time on every non-deleted muster activity, the same kind
    ''' of timestamp touch that migration 86 applies to zones.
    ''' </summary>
    Private Function RunMigration66(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 66", True)

        If GetTableSchema("muster_activities", Nothing) = "" Then
            Return False
        End If

        Dim stmt As String = "UPDATE muster_activities set updated_at=NOW() WHERE deleted_at IS NULL "
        ExecuteNonQuery(stmt, "", Nothing, Nothing, 0)

        Return True
    End Function

    ''' <summary>
    ''' Sets server_reader=1 on the non-deleted reader whose guid is this device's id. It uses its
    ''' own connection and no transaction.
    ''' </summary>
    Private Function RunMigration68(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 68", True)
        Try
            conn = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
            conn.Open()

            If GetTableSchema("readers", conn) = "" Then
                Return False
            End If

            CreateTableIfNecessary("readers", sErr, conn, Nothing, Nothing, Nothing)

            Dim deviceId As String = DeviceManagement.GetDeviceId()
            Dim stmt As String = "UPDATE readers set server_reader=1 WHERE deleted_at IS NULL and guid='" & Replace(deviceId, "'", "''") & "'"
            Dim rows As Integer = -1
            ' ExecuteNonQuery signals failure with a negative count and puts the message in sErr.
            ' Here that message is only shown, and the method still returns True.
            rows = ExecuteNonQuery(stmt, sErr, conn, Nothing, 0)
            If rows < 0 Then
                MsgBox(sErr)
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            sErr = ex.Message
            Return False
        Finally
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
            End If
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Recreates the id_works_badges view, which has one row per non-deleted badge with the
    ''' holder's name, company, group, role and picture. The view must be dropped first because
    ''' CREATE VIEW fails when the name already exists.
    ''' </summary>
    Private Function RunMigration78(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Object
        SplashAndLogStatus(modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 78", True)
        Try

            conn = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
            conn.Open()

            Dim sql As String = ""

            If GetTableSchema("users", conn) = "" Then
                Return False
            End If

            sql = "DROP VIEW IF EXISTS id_works_badges"

            If ExecuteNonQuery(sql, sErr, conn, Nothing, 0) < 0 Then
                MsgBox(sErr)
            End If

            ' Every join from badges is a LEFT JOIN, so a badge with no user still matches
            ' u.deleted_at IS NULL and appears with empty user columns. group_name comes from the
            ' active group membership with the oldest updated_at. The vbTab only adds whitespace
            ' to the SQL.
            sql = "create view id_works_badges AS " &
                " SELECT u.employee_no as employee_no, u.first_name as first_name, u.last_name as last_name, companies.name as company_name, " &
                " " & vbTab & "(SELECT groups.name from groups_users inner join groups on groups_users.group_id = groups.id WHERE groups_users.deleted_at IS NULL AND groups_users.user_id = u.id ORDER by groups_users.updated_at ASC LIMIT 1) as group_name, roles.name as role_name, pictures.picture as picture, " &
                " badges.badge_no FROM badges left join users as u on badges.user_id = u.id left join companies on companies.id = u.company_id left join pictures on pictures.id = u.picture_id left join roles on roles.id = u.role_id WHERE badges.deleted_at IS NULL AND u.deleted_at IS NULL"

            If ExecuteNonQuery(sql, sErr, conn, Nothing, 0) < 0 Then
                MsgBox(sErr)
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            sErr = ex.Message
            Return False
        Finally
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
            End If

        End Try

        Return True

    End Function


#End Region

#Region "RACE"

    ''' <summary>
    ''' Moves each active user's zone timestamp into current_zone_timestamp and restarts
    ''' zone_updated_at at the current time.
    ''' </summary>
    Private Function RunMigration83(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 83", True)
        Try
            conn = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
            conn.Open()

            If GetTableSchema("users", conn) = "" Then
                Return False
            End If

            CreateTableIfNecessary("users", sErr, conn, Nothing, Nothing, Nothing)

            ' Within one UPDATE, every right-hand side reads the row's old values. Example: a
            ' zone_updated_at of 09:00 is copied into current_zone_timestamp, and only then is
            ' zone_updated_at replaced by NOW().
            Dim stmt As String = "UPDATE users set current_zone_timestamp=zone_updated_at,zone_updated_at=NOW() WHERE deleted_at IS NULL"
            Dim rows As Integer = -1
            rows = ExecuteNonQuery(stmt, sErr, conn, Nothing, 0)
            If rows < 0 Then
                MsgBox(sErr)
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            sErr = ex.Message
            Return False
        Finally
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
            End If
        End Try

        Return True
    End Function

#End Region

#Region "V3.6"

    ''' <summary>
    ''' Renames the attachments table to activity_attachments by copying all its rows into a new
    ''' table and then dropping the old one. It does nothing when the attachments table is missing,
    ''' or when a DBVersion setting with an id greater than 0 exists.
    ''' </summary>
    Private Function RunMigration84ActivityAttachments(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 84", True)
        Try
            conn = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
            conn.Open()

            If GetTableSchema("attachments", conn) = "" Then
                Return False
            End If

            ' A DBVersion row in settings leads to a notice and a True result, with the
            ' attachments table left as it is.
            If ExecuteScalarQuery("SELECT id from settings where name='DBVersion'", "", conn, Nothing, "") > 0 Then
                MsgBox("Updating TagTrakker database in XPE. Do not change attachments table.")
                Return True
            End If


            ' The copy has to succeed before the drop is attempted. If the copy fails, the method
            ' returns False and attachments is kept.
            Dim stmt As String = "Create table activity_attachments as SELECT * from attachments"
            Dim rows As Integer = -1
            rows = ExecuteNonQuery(stmt, sErr, conn, Nothing, 0)
            If rows < 0 Then
                MsgBox("Error during creation of activity_attachments: " & vbCrLf & sErr)
                Return False
            End If

            stmt = "DROP TABLE attachments"
            rows = ExecuteNonQuery(stmt, sErr, conn, Nothing, 0)
            ' A failed DROP is only shown in a message box, so both tables can remain while the
            ' method still returns True.
            If rows < 0 Then
                MsgBox("Error during creation of activity_attachments: " & vbCrLf & sErr)
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            sErr = ex.Message
            Return False
        Finally

            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
            End If

        End Try

        Return True
    End Function

    ''' <summary>
    ''' Adds an antenna_port column to readers and fills it from antenna_number. Before anything
    ''' else, it runs the boolean NOT NULL conversion on its own connection.
    ''' </summary>
    Private Function RunMigration85ReadersAntennaPort(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 85", True)
        Try
            conn = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
            conn.Open()

            ' Fix existing non boolean values 
            RunMigrationConvertBooleanToNotNull(conn, trans, sErr)

            Dim schema As String = GetTableSchema("readers", conn)
            ' Returns False when readers is missing, or when its schema text already contains
            ' "antenna_port" anywhere. That second case makes a rerun do nothing.
            If schema = "" Or schema.Contains("antenna_port") Then
                Return False
            End If

            ' The backup copy keeps the old rows while CreateTableIfNecessary reshapes readers. If
            ' the backup fails, the method stops before readers is touched.
            Dim stmt As String = "CREATE TABLE readers_antenna_port_backup AS SELECT * from readers "
            Dim rows As Integer = -1
            rows = ExecuteNonQuery(stmt, sErr, conn, Nothing, 0)
            If rows < 0 Then
                MsgBox("Error during creation of readers_antenna_port_backup: " & vbCrLf & sErr)
                Return False
            End If

            CreateTableIfNecessary("readers", sErr, conn, Nothing, Nothing, Nothing)

            ' Matches rows by id between readers and the backup. A reader with no backup row gets
            ' NULL in antenna_port.
            stmt = "update readers set antenna_port=(select antenna_number from readers_antenna_port_backup where readers_antenna_port_backup.id = readers.id LIMIT 1)"
            rows = ExecuteNonQuery(stmt, sErr, conn, Nothing, 0)
            If rows < 0 Then
                MsgBox("Error during update of readers_antenna_port: " & vbCrLf & sErr)
            End If

            ' The backup table is dropped even if the copy-back step above reported an error.
            stmt = "DROP TABLE readers_antenna_port_backup"
            rows = ExecuteNonQuery(stmt, sErr, conn, Nothing, 0)
            If rows < 0 Then
                MsgBox("Error during drop readers_antenna_port_backup: " & vbCrLf & sErr)
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            sErr = ex.Message
            Return False
        Finally

            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
            End If

        End Try

        Return True
    End Function

    ''' <summary>
    ''' Touches updated_at on every non-deleted zone. It writes no status line, and the result is
    ''' not checked.
    ''' </summary>
    Private Function RunMigration86(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean

        ' Force an updated so the new version is uploaded to the cloud and used by all readers.
        Dim stmt As String = "UPDATE zones set updated_at=NOW() where deleted_at IS NULL"
        ExecuteNonQuery(stmt, "", Nothing, Nothing, 0)

        Return True
    End Function

    ''' <summary>
    ''' Runs the boolean-to-NOT-NULL conversion with the caller's connection and transaction, and
    ''' returns True whatever that conversion reports in sErr.
    ''' </summary>
    Private Function RunMigration87(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 87", True)
        ' Fix existing non boolean values 
        RunMigrationConvertBooleanToNotNull(conn, trans, sErr)

        Return True
    End Function


#End Region



End Module
