' Holds numbered data-migration steps that reshape existing rows after schema changes. Each step
' logs a localized "running migration" status, then opens its own connection from
' modDatabase.g_sConn instead of using the connection passed in. Next it usually checks or
' refreshes the target table through GetTableSchema and CreateTableIfNecessary, and then runs
' UPDATE statements that convert or backfill columns. Errors surface through MsgBox or sErr and
' make the step return False, and Finally closes the connection the step opened. Steps 17, 18 and
' 20 all rewrite badge_activities.paired_activity_id, so their relative order decides the final
' pairings.
Imports System.Data.Common
Imports Ralvaria.Encryption
Imports Ralvaria.DatabaseSync
Imports XPressEntry
Imports XPressEntryForms

Partial Module modDatabaseXPE
    ''' <summary>
    ''' Converts stored date and time values to UTC across every table whose create statement names
    ''' one of the common timestamp columns, then across a fixed list of other date columns. Each
    ''' run shifts the values again, so the step must run only once against a given database.
    ''' </summary>
    Private Function RunMigration12(ByVal conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus($"{modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration")} 12", True)
        Try
            ' The ByVal conn is replaced by a fresh connection, so the caller's connection is
            ' neither used nor closed here. Only this new connection is closed in Finally.
            conn = modDatabase.NewDBConnection(modDatabase.g_sConn, modDatabase.DB_TYPES.UNSPECIFIED)
            conn.Open()
            ' An empty schema string for reader_profiles ends the step with False before any
            ' update runs. The Finally block still closes the connection on this early Return.
            If GetTableSchema("reader_profiles", conn) = "" Then Return False
            Dim sSQL As String
            ' Builds one UPDATE per table from its create statement. For example, a statement
            ' naming updated_at and created_at gives "UPDATE t SET updated_at=datetime(updated_at,
            ' 'utc') ,created_at=datetime(created_at, 'utc') ".
            For Each sTableName As String In g_htTableCreateStatements.Keys
                sSQL = "UPDATE " & sTableName & " SET "
                Dim sCols As String = ""
                ' Each check is a plain substring test on the whole create statement text, so any
                ' occurrence of the name in that text counts as a match.
                If g_htTableCreateStatements(sTableName).ToString.Contains("updated_at") Then
                    sCols = "updated_at=datetime(updated_at, 'utc') "
                End If
                If g_htTableCreateStatements(sTableName).ToString.Contains("zone_updated_at") Then
                    ' The comma is added only when an earlier clause exists, so the SET list never
                    ' starts with a separator.
                    If sCols <> "" Then
                        sCols &= ","
                    End If
                    sCols &= "zone_updated_at=datetime(zone_updated_at, 'utc') "
                End If
                If g_htTableCreateStatements(sTableName).ToString.Contains("created_at") Then
                    If sCols <> "" Then
                        sCols &= ","
                    End If
                    sCols &= "created_at=datetime(created_at, 'utc') "
                End If
                If g_htTableCreateStatements(sTableName).ToString.Contains("deleted_at") Then
                    If sCols <> "" Then
                        sCols &= ","
                    End If
                    sCols &= "deleted_at=datetime(deleted_at, 'utc') "
                End If
                If g_htTableCreateStatements(sTableName).ToString.Contains("timestamp") Then
                    If sCols <> "" Then
                        sCols &= ","
                    End If
                    sCols &= "timestamp=datetime(timestamp, 'utc') "
                End If
                ' Tables that match none of the names get no statement at all. Results from this
                ' loop are not checked, while the fixed updates below do check theirs.
                If sCols <> "" Then
                    sSQL &= sCols
                    ExecuteNonQuery(sSQL, sErr, conn, trans, 0)
                End If
            Next
            ' Each fixed-table update shows sErr when ExecuteNonQuery returns a negative count,
            ' then carries on. A failure here still lets the step return True.
            sSQL = "update certificates_users SET starts_at=datetime(starts_at, 'utc'), ends_at=datetime(ends_at, 'utc')"
            If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) < 0 Then
                MsgBox(sErr)
            End If

            sSQL = "update items SET requested_reorder_at=datetime(requested_reorder_at, 'utc'), last_counted_at=datetime(last_counted_at, 'utc')"
            If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) < 0 Then
                MsgBox(sErr)
            End If

            sSQL = "update musters SET date_start=datetime(date_start, 'utc'), date_end=datetime(date_end, 'utc')"
            If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) < 0 Then
                MsgBox(sErr)
            End If

            sSQL = "update reader_activities SET logged_in_at=datetime(logged_in_at, 'utc')  ,logged_out_at=datetime(logged_out_at, 'utc') ,door_last_updated_at=datetime(door_last_updated_at, 'utc') ,reader_last_active_at=datetime(reader_last_active_at, 'utc')"
            If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) < 0 Then
                MsgBox(sErr)
            End If

            sSQL = "update server_activities SET booted_at=datetime(booted_at, 'utc')  ,checked_in_at=datetime(checked_in_at, 'utc')"
            If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) < 0 Then
                MsgBox(sErr)
            End If

            sSQL = "update scheduled_tasks SET last_execution=datetime(last_execution, 'utc') "
            If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) < 0 Then
                MsgBox(sErr)
            End If

            ' badges is passed through CreateTableIfNecessary before its date columns are
            ' converted, unlike the tables updated above.
            CreateTableIfNecessary("badges", sErr, conn, trans, Nothing, Nothing)

            sSQL = "update badges SET expiration_date=datetime(expiration_date, 'utc')  ,activation_date=datetime(activation_date, 'utc')"
            If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) < 0 Then
                MsgBox(sErr)
            End If

            Return True
        Catch ex As Exception
            ' A rollback is attempted only when the passed transaction belongs to this step's own
            ' connection. A transaction on the caller's connection is left alone.
            If Not (conn Is Nothing) AndAlso conn.State = ConnectionState.Open AndAlso trans IsNot Nothing AndAlso trans.Connection Is conn Then trans.Rollback()
            MsgBox(ex.Message)
        Finally
            If Not (conn Is Nothing) AndAlso conn.State = ConnectionState.Open Then conn.Close()
        End Try
        ' Reached only after an exception, which has already been shown, so the step returns
        ' False.
        Return False

    End Function

    ''' <summary>
    ''' Fills picture_size from the byte length of each stored picture, then compacts the database.
    ''' </summary>
    Private Function RunMigration13(ByVal conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus($"{modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration")} 13", True)
        Try
            conn = modDatabase.NewDBConnection(modDatabase.g_sConn, modDatabase.DB_TYPES.UNSPECIFIED)
            conn.Open()
            ' The step returns False when no schema comes back for pictures, and Finally still
            ' closes the connection.
            If GetTableSchema("pictures", conn) = "" Then Return False
            CreateTableIfNecessary("pictures", sErr, conn, trans, Nothing, Nothing)
            ' No WHERE clause, so every row is recomputed and a second run gives the same sizes.
            ' The result is not checked.
            Dim sSQL As String = "update pictures SET picture_size=length(picture) "
            ExecuteNonQuery(sSQL, sErr, conn, trans, 0)
            ' VACUUM rebuilds the database file. A failure is only shown, and the step still
            ' returns True.
            sSQL = "VACUUM"
            If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) < 0 Then
                MsgBox(sErr)
            End If

            Return True
        Catch ex As Exception
            If Not (conn Is Nothing) AndAlso conn.State = ConnectionState.Open AndAlso trans IsNot Nothing Then trans.Rollback()
            MsgBox(ex.Message)
        Finally
            If Not (conn Is Nothing) AndAlso conn.State = ConnectionState.Open Then conn.Close()
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Stamps this machine's device id onto the server's own reader row, but only if that row has
    ''' no guid yet.
    ''' </summary>
    Private Function RunMigration16(ByVal conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus($"{modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration")} 16", True)
        Try
            conn = modDatabase.NewDBConnection(modDatabase.g_sConn, modDatabase.DB_TYPES.UNSPECIFIED)
            conn.Open()
            If GetTableSchema("readers", conn) = "" Then Return False

            CreateTableIfNecessary("readers", sErr, conn, Nothing, Nothing, Nothing)
            ' A Nothing device id becomes an empty string below, and embedded single quotes are
            ' doubled to keep the SQL literal intact.
            Dim guid As String = DeviceManagement.GetDeviceId()
            ' FindOrCreateServerReader supplies the id of the reader row that the WHERE clause
            ' targets.
            Dim serverReaderId As Integer = FindOrCreateServerReader(conn, trans, "")
            ' The guid filter means an existing guid is never overwritten, so rerunning is
            ' harmless. Deleted rows and rows with an external_id are skipped.
            Dim sSQL As String = "UPDATE readers set guid='" & If(guid, "").Replace("'", "''") & "', updated_at=NOW() WHERE (deleted_at IS NULL)  AND id=" & serverReaderId & " AND (external_id IS NULL)  AND (guid is NULL or guid='')"
            If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) < 0 Then
                MsgBox(sErr)
            End If
        Catch ex As Exception
            If Not (conn Is Nothing) AndAlso conn.State = ConnectionState.Open AndAlso trans IsNot Nothing Then trans.Rollback()
            MsgBox(ex.Message)
            Return False
        Finally
            If Not (conn Is Nothing) AndAlso conn.State = ConnectionState.Open Then conn.Close()
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Links each badge activity to the same user's next later, non-deleted, granted activity. It
    ''' runs without a transaction, so a failure midway can leave some rows updated.
    ''' </summary>
    Private Function RunMigration17(ByVal conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus($"{modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration")} 17", True)
        Try
            conn = modDatabase.NewDBConnection(modDatabase.g_sConn, modDatabase.DB_TYPES.UNSPECIFIED)
            conn.Open()
            If GetTableSchema("badge_activities", conn) = "" Then Return False
            CreateTableIfNecessary("badge_activities", sErr, conn, Nothing, Nothing, Nothing)
            ' The ORDER BY with LIMIT 1 picks the earliest later match, and rows with none become
            ' NULL. For example, a user with rows 1 (08:00), 2 (09:00, granted) and 3 (10:00,
            ' granted) gets 1→2, 2→3 and 3→NULL. There is no WHERE clause, so every row is
            ' rewritten.
            Dim sSQL As String = "UPDATE badge_activities SET paired_activity_id =                           (select activity_inner.id  from badge_activities activity_inner where                      (activity_inner.user_id = badge_activities.user_id)                       AND (activity_inner.timestamp > badge_activities.timestamp)                       and activity_inner.deleted_at IS NULL                       AND activity_inner.entry_granted                        AND activity_inner.timestamp >= badge_activities.timestamp                       order by activity_inner.timestamp limit 1) "
            Dim rowCount As Integer = ExecuteNonQuery(sSQL, sErr, conn, Nothing, 0)
            If rowCount < 0 Then MsgBox(sErr)
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        Finally
            If Not (conn Is Nothing) AndAlso conn.State = ConnectionState.Open Then conn.Close()
        End Try
        Return True

    End Function

    Private Function RunMigration18(ByVal conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus($"{modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration")} 18", True)
        Try
            conn = modDatabase.NewDBConnection(modDatabase.g_sConn, modDatabase.DB_TYPES.UNSPECIFIED)
            conn.Open()
            If GetTableSchema("badge_activities", conn) = "" Then Return False
            CreateTableIfNecessary("badge_activities", sErr, conn, Nothing, Nothing, Nothing)
            Dim sSQL As String = ""
            ' IF NOT EXISTS lets the index creation repeat safely. The index covers the column the
            ' following subquery matches on.
            sSQL = "CREATE INDEX IF NOT EXISTS badge_activities_paired_activity_id ON badge_activities(paired_activity_id)"
            If ExecuteNonQuery(sSQL, sErr, conn, Nothing, 0) < 0 Then MsgBox(sErr)
            ' When several activities point at the same paired id, only the latest one keeps it.
            ' For example, rows at 08:00 and 08:30 that both pair to 09:00 leave the 08:00 row
            ' NULL. Rows with equal timestamps both keep their link because the test is strict.
            sSQL = "UPDATE badge_activities SET paired_activity_id = NULL  WHERE paired_activity_id IS NOT NULL AND  (SELECT id from badge_activities as ba_later WHERE ba_later.paired_activity_id = badge_activities.paired_activity_id AND ba_later.timestamp > badge_activities.timestamp) IS NOT NULL "
            If ExecuteNonQuery(sSQL, sErr, conn, Nothing, 0) < 0 Then MsgBox(sErr)
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        Finally
            If Not (conn Is Nothing) AndAlso conn.State = ConnectionState.Open Then conn.Close()
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Declared without As Boolean, so the True or False comes back boxed as Object.
    ''' </summary>
    Private Function RunMigration20(ByVal conn As DbConnection, trans As DbTransaction, ByRef sErr As String)
        SplashAndLogStatus($"{modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration")} 20", True)
        Try
            conn = modDatabase.NewDBConnection(modDatabase.g_sConn, modDatabase.DB_TYPES.UNSPECIFIED)
            conn.Open()
            If GetTableSchema("badge_activities", conn) = "" Then Return False
            CreateTableIfNecessary("badge_activities", sErr, conn, Nothing, Nothing, Nothing)
            ' Recomputes every pairing like step 17, and also requires the later activity to end
            ' in a different zone. For example, A at 08:00, A at 08:10 and B at 09:00 pair the
            ' 08:00 row with the 09:00 row. A NULL zone_end_id never satisfies <>, so such rows
            ' pair with nothing.
            Dim sSQL As String = "UPDATE badge_activities SET paired_activity_id =                           (select activity_inner.id  from badge_activities activity_inner where                      (activity_inner.user_id = badge_activities.user_id)                       AND (activity_inner.timestamp > badge_activities.timestamp)                       and activity_inner.deleted_at IS NULL                       AND activity_inner.zone_end_id <> badge_activities.zone_end_id                       AND activity_inner.entry_granted                        AND activity_inner.timestamp >= badge_activities.timestamp                       order by activity_inner.timestamp limit 1) "
            Dim rowCount As Integer = ExecuteNonQuery(sSQL, sErr, conn, Nothing, 0)
            If rowCount < 0 Then MsgBox(sErr)
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        Finally
            If Not (conn Is Nothing) AndAlso conn.State = ConnectionState.Open Then conn.Close()
        End Try
        Return True

    End Function

    Private Function RunMigration23(ByVal conn As DbConnection, trans As DbTransaction, ByRef sErr As String)
        SplashAndLogStatus($"{modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration")} 23", True)
        Try
            conn = modDatabase.NewDBConnection(modDatabase.g_sConn, modDatabase.DB_TYPES.UNSPECIFIED)
            conn.Open()
            If GetTableSchema("readers", conn) = "" Then Return False
            CreateTableIfNecessary("readers", sErr, conn, Nothing, Nothing, Nothing)
            ' Sets server_reader=1 on at most one row: the non-deleted reader named 'Server
            ' Reader' with the lowest external_id. No other row is reset to 0, and when no reader
            ' has that name nothing changes.
            Dim sSQL As String = "UPDATE readers set server_reader=1 WHERE id IN(SELECT id from readers where deleted_at IS NULL and name='Server Reader' ORDER BY external_id ASC LIMIT 1)"
            Dim rowCount As Integer = ExecuteNonQuery(sSQL, sErr, conn, Nothing, 0)
            If rowCount < 0 Then MsgBox(sErr)
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        Finally
            If Not (conn Is Nothing) AndAlso conn.State = ConnectionState.Open Then conn.Close()
        End Try
        Return True

    End Function

    Private Function RunMigration27(ByVal conn As DbConnection, trans As DbTransaction, ByRef sErr As String)
        SplashAndLogStatus($"{modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration")} 27", True)
        Try
            ' Add picture_import_params to startup_import_tables
            conn = modDatabase.NewDBConnection(modDatabase.g_sConn, modDatabase.DB_TYPES.UNSPECIFIED)
            conn.Open()
            ' From this step on, each step begins its own transaction on its own connection,
            ' replacing the trans argument.
            trans = conn.BeginTransaction()
            CreateTableIfNecessary("startup_import_tables", sErr, conn, trans, Nothing, Nothing)
            ' Moves import SQL that starts with the picture-parameters prefix into
            ' picture_import_params, blanks import_sql and flags the row as a picture. Moved rows
            ' no longer match the LIKE pattern, so a rerun skips them.
            Dim sSQL As String = "UPDATE startup_import_tables set picture_import_params=import_sql,import_sql='',is_picture=1 where import_sql like 'PICTURE IMPORT PARAMETERS: %'"
            If ExecuteNonQuery(sSQL, sErr, conn, Nothing, 0) < 0 Then MsgBox(sErr)

            CreateTableIfNecessary("pictures", sErr, conn, trans, Nothing, Nothing)
            ' Every picture row is labeled jpg, whatever its content.
            sSQL = "UPDATE pictures set file_type='jpg'"
            If ExecuteNonQuery(sSQL, sErr, conn, Nothing, 0) < 0 Then MsgBox(sErr)
            trans.Commit()
            trans.Dispose()
            ' Clearing trans after commit keeps the Catch block from calling Rollback on a
            ' finished transaction.
            trans = Nothing
        Catch ex As Exception
            If Not (conn Is Nothing) AndAlso conn.State = ConnectionState.Open AndAlso trans IsNot Nothing Then trans.Rollback()
            MsgBox(ex.Message)
            Return False
        Finally
            If Not (conn Is Nothing) AndAlso conn.State = ConnectionState.Open Then conn.Close()
        End Try
        Return True

    End Function

    Private Function RunMigration28(ByVal conn As DbConnection, trans As DbTransaction, ByRef sErr As String)
        SplashAndLogStatus($"{modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration")} 28", True)
        Try
            conn = modDatabase.NewDBConnection(modDatabase.g_sConn, modDatabase.DB_TYPES.UNSPECIFIED)
            conn.Open()
            trans = conn.BeginTransaction()

            ' Maps zone_end_id to zone_id for muster_activities. It is handed to
            ' CreateTableIfNecessary in the argument that the other steps leave as Nothing.
            Dim htColumnRename As New Dictionary(Of String, String)
            htColumnRename.Add("zone_end_id", "zone_id")
            CreateTableIfNecessary("muster_activities", sErr, conn, trans, htColumnRename, Nothing)
            trans.Commit()
            trans.Dispose()
            trans = Nothing
        Catch ex As Exception
            If Not (conn Is Nothing) AndAlso conn.State = ConnectionState.Open AndAlso trans IsNot Nothing Then trans.Rollback()
            MsgBox(ex.Message)
            Return False
        Finally
            If Not (conn Is Nothing) AndAlso conn.State = ConnectionState.Open Then conn.Close()
        End Try
        Return True

    End Function

    Private Function RunMigration32(ByVal conn As DbConnection, trans As DbTransaction, ByRef sErr As String)
        SplashAndLogStatus($"{modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration")} 32", True)
        Try
            conn = modDatabase.NewDBConnection(modDatabase.g_sConn, modDatabase.DB_TYPES.UNSPECIFIED)
            conn.Open()
            trans = conn.BeginTransaction()
            CreateTableIfNecessary("readers", sErr, conn, trans, Nothing, Nothing)
            ' Copies each reader's freedom settings from its profile, and every reader gets the
            ' fixed name 'Freedom Board'. Each column uses its own correlated subquery, so a
            ' reader whose profile_id matches no profile gets NULL settings.
            Dim sSQL As String = "UPDATE readers set freedom_ip=(select freedom_ip from reader_profiles where reader_profiles.id = readers.profile_id),freedom_name='Freedom Board',freedom_port=(select freedom_port from reader_profiles where reader_profiles.id = readers.profile_id),freedom_success=(select freedom_success from reader_profiles where reader_profiles.id = readers.profile_id),freedom_debug=(select freedom_debug from reader_profiles where reader_profiles.id = readers.profile_id),freedom_enqueue_requests=(select freedom_enqueue_requests from reader_profiles where reader_profiles.id = readers.profile_id)"
            If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) < 0 Then
                ' On failure the step rolls back and returns False without showing a message,
                ' leaving the text in sErr for the caller. Finally still closes the connection.
                trans.Rollback()
                Return False
            End If
            trans.Commit()
            trans.Dispose()
            trans = Nothing
        Catch ex As Exception
            If Not (conn Is Nothing) AndAlso conn.State = ConnectionState.Open AndAlso trans IsNot Nothing Then trans.Rollback()
            MsgBox(ex.Message)
            Return False
        Finally
            If Not (conn Is Nothing) AndAlso conn.State = ConnectionState.Open Then conn.Close()
        End Try
        Return True

    End Function

    Private Function RunMigration35(ByVal conn As DbConnection, trans As DbTransaction, ByRef sErr As String)
        SplashAndLogStatus($"{modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration")} 35", True)
        Try
            conn = modDatabase.NewDBConnection(modDatabase.g_sConn, modDatabase.DB_TYPES.UNSPECIFIED)
            conn.Open()
            trans = conn.BeginTransaction()
            CreateTableIfNecessary("readers", sErr, conn, trans, Nothing, Nothing)
            ' Derives the flag from external_id: NULL or '' gives 0 and any other value gives 1.
            ' For example, '42' gives 1. Rerunning yields the same values.
            Dim sSQL As String = "UPDATE readers set external_reader= CASE WHEN external_id IS NULL OR external_id='' THEN 0 ELSE 1 END "
            If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) < 0 Then
                trans.Rollback()
                Return False
            End If
            trans.Commit()
            trans.Dispose()
            trans = Nothing
        Catch ex As Exception
            If Not (conn Is Nothing) AndAlso conn.State = ConnectionState.Open AndAlso trans IsNot Nothing Then trans.Rollback()
            MsgBox(ex.Message)
            Return False
        Finally
            If Not (conn Is Nothing) AndAlso conn.State = ConnectionState.Open Then conn.Close()
        End Try
        Return True

    End Function

    Private Function RunMigration36(ByVal conn As DbConnection, trans As DbTransaction, ByRef sErr As String)
        SplashAndLogStatus($"{modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_2150_Running_Migration")} 36", True)
        ' Only the status line is logged. No database work is done, the arguments go unused, and
        ' the step always succeeds.
        Return True
    End Function

End Module
