' Checks database rights, brings the schema up to the current version, and finds or registers
' reader rows. CreateDatabaseTables loads g_Settings and runs the version migration. When that
' migration or g_bRunCreateTableStatements calls for it, the function drops triggers and verifies
' every table in g_htTableCreateStatements. It then adds indexes, builds the SQLite view and seeds
' default rows on one connection. Last, it recreates triggers and writes the resulting DBVersion
' back. Shared state read here includes g_iConnType, g_sConn, g_Settings,
' g_htTableCreateStatements, g_lstTablesIndexes and g_bMigrationCancelled. The two FindOrCreate
' functions look a reader up by guid and insert one if none matches.
Imports System.Data.Common
Imports System.Data.SQLite
Imports System.Resources
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters
Imports Ralvaria
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.DatabaseSync.modDatabase.DB_PARAM_TYPE
Imports Ralvaria.DatabaseSync.modDatabase.DB_TYPES
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.cLog
Imports XPressEntry

Partial Module modDatabaseXPE

#Region "Vars"

#End Region

#Region "Db Creation and Migration"
    ''' <summary>
    ''' Returns 1 when schema changes are fully allowed (SQLite, or a SQL Server db_owner), 0 when
    ''' the user is only db_ddladmin, and -1 otherwise or for any other connection type. sErr always
    ''' carries a readable status message, not only on failure.
    ''' </summary>
    Public Function CurrentUserIsDBOwner(ByRef sErr As String) As Integer
        Dim iRet As Integer = -1

        If g_iConnType = DB_TYPES.SQLITE Then
            sErr = "SQLite Database. Check Passes"
            iRet = 1
        ElseIf g_iConnType = DB_TYPES.SQLSERVER Then
            Dim oDB As New cDb(g_sConn, cDb.GetDbConnNameType(g_iConnType))
            ' IS_ROLEMEMBER yields 1 for a member and 0 for a non-member. Only an exact 1 counts,
            ' so any other value falls through to the db_ddladmin check.
            iRet = oDB.ExecuteScalarQuery("SELECT IS_ROLEMEMBER('db_owner')", "", Nothing, Nothing, sErr)
            If iRet = 1 Then
                sErr = "Current User Is db_owner"
                iRet = 1
            Else
                iRet = oDB.ExecuteScalarQuery("SELECT IS_ROLEMEMBER('db_ddladmin')", "", Nothing, Nothing, sErr)
                If iRet = 1 Then
                    sErr = "Current User Is db_ddladmin"
                    iRet = 0
                Else
                    ' Appends whatever error text the second query left in sErr, so a query
                    ' failure is reported together with the permission message.
                    sErr = "Current User not able to modify table Schema. " & sErr
                    iRet = -1
                End If
            End If
        Else
            sErr = "Unknown DB Type"
            iRet = -1
        End If

        Return iRet
    End Function

    ''' <summary>
    ''' Returns True only when settings load, the migration reaches the target version, and each
    ''' later step that sets the status succeeds. Whatever the outcome, g_Settings.DBVersion is
    ''' rewritten at the end whenever settings exist. usd becomes the splash/log callback for the
    ''' module only when it is supplied.
    ''' </summary>
    Public Function CreateDatabaseTables(ByRef sErr As String, usd As SplashLogDelegate, Optional bCheckDBName As Boolean = True) As Boolean
        If usd IsNot Nothing Then
            modDatabaseSplashLogCallback = usd
        End If

        Dim bReturn As Boolean

        Dim iDBVerStart As Integer = -1
        Dim iDBVerBefore As Integer = -1
        Dim iDBVerNew As Integer = -1
        Dim conn As DbConnection = Nothing
        Dim trans As DbTransaction = Nothing

        Dim bStatus As Boolean = True

        Try

            ' An early return here happens before any version work, so DBVersion is left untouched
            ' on a name mismatch.
            If bCheckDBName Then
                'Make sure database name contains "XPressEntry".
                If Not CheckDBNameContainsXPressEntry() Then
                    sErr = "Database Name does Not contain XPressEntry"
                    Return False
                End If
            End If

            CreateTableStatementsSQLite()

            Dim oDB As New cDb(g_sConn, cDb.GetDbConnNameType(g_iConnType))

            ' Settings are tried twice. The first attempt reads them straight away; if that
            ' throws, the settings table is created and the read retried. The second failure
            ' message replaces the first, and a null result after both marks the whole run as
            ' failed.
            If g_Settings Is Nothing Then
                Try
                    g_Settings = New cProgramSettings(oDB)
                Catch ex As Exception
                    sErr = "Error Creating Settings"
                End Try
            End If
            If g_Settings Is Nothing Then
                CreateTableIfNecessary("settings", sErr)
                Try
                    g_Settings = New cProgramSettings(oDB)
                Catch ex As Exception
                    sErr = "Error Creating Settings. " & ex.Message
                End Try
            End If
            If g_Settings Is Nothing Then
                sErr = "Settings object Creation failed during CreateDatabaseTables. " & sErr
                bStatus = False
            End If

            Dim bMigrateDatabaseWasNeeded As Boolean = False

            If bStatus Then
                ' iDBVerBefore is the stored version and iDBVerNew the highest known version. They
                ' are kept so that the final write-back can choose between them.
                iDBVerBefore = g_Settings.DBVersion
                iDBVerNew = GetMaxDBVersion()
                Dim iDBVerAfter As Integer = 0
                SplashAndLogStatus("Migrating from " & iDBVerBefore & " to " & iDBVerNew, True)
                ' The run fails if iDBVerAfter ends below the target. For example, a database
                ' migrated from 38 that stops at 40 with a target of 42 reports "Stuck at 40",
                ' with the migration's own error text on the next line.
                bMigrateDatabaseWasNeeded = MigrateDatabaseIfNeeded(iDBVerAfter, iDBVerStart, sErr)
                ' Forces the full table, index, view and default-data pass even when the migration
                ' itself reported that nothing was needed.
                If g_bRunCreateTableStatements Then
                    bMigrateDatabaseWasNeeded = True
                End If
                If iDBVerAfter < iDBVerNew Then
                    sErr = "Failure migrating database. Stuck at " & iDBVerAfter & vbCrLf & sErr
                    bStatus = False
                End If
            End If

            If bStatus Then

                ' One connection is opened for the whole update and is shared by every table,
                ' index, view and default-data call below. When no migration is needed it is
                ' opened and closed with no work done.
                conn = NewDBConnection(g_sConn)
                conn.Open()

                If bMigrateDatabaseWasNeeded Then
                    'Drop triggers that might interfere with table updates
                    OccupancyTriggersDrop(oDB, conn, trans, sErr)
                    PicturesTriggersDrop(conn, trans, sErr)
                    ExternalUsersTriggersDrop(conn, trans, sErr)

                    'VERIFY ALL TABLES
                    For Each skey As String In g_htTableCreateStatements.Keys
                        ' Cancellation is checked before each table. The message names the table
                        ' that was not reached, and the loop stops at once.
                        If g_bMigrationCancelled Then
                            sErr = "Migration Cancelled before " & skey
                            bStatus = False : Exit For
                        End If
                        SplashAndLogStatus(modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_1033_Updating_Table_") & skey, True)
                        ' The first table that cannot be created or updated stops the loop,
                        ' leaving sErr from that table and skipping indexes, view and default
                        ' data.
                        If Not CreateTableIfNecessary(skey, sErr, conn, trans) Then
                            bStatus = False
                            Exit For
                        End If
                    Next

                    If bStatus Then
                        'Add Standard Indexes
                        For Each tableName As String In g_htTableCreateStatements.Keys
                            ' The test is a plain substring search on the CREATE statement text.
                            ' Any statement containing "external_id" anywhere qualifies,
                            ' startup_import_tables excepted.
                            If g_htTableCreateStatements(tableName).Contains("external_id") AndAlso
                               tableName <> "startup_import_tables" Then
                                DBIndexAddStandard("", tableName, "external_id")
                            End If

                            ' updated_at and deleted_at indexes are skipped for badge_activities,
                            ' server_logs and settings even when those columns exist.
                            If g_htTableCreateStatements(tableName).Contains("updated_at") AndAlso
                               tableName <> "badge_activities" AndAlso
                               tableName <> "server_logs" AndAlso
                               tableName <> "settings" Then
                                DBIndexAddStandard("", tableName, "updated_at")
                            End If

                            If g_htTableCreateStatements(tableName).Contains("deleted_at") AndAlso
                               tableName <> "badge_activities" AndAlso
                               tableName <> "server_logs" AndAlso
                               tableName <> "settings" Then
                                DBIndexAddStandard("", tableName, "deleted_at")
                            End If
                        Next

                        ' Fixed indexes for lookup and join columns. An empty first argument
                        ' leaves the index name to DBIndexAddStandard, while the named calls fix
                        ' the name. These calls return nothing that is checked here.
                        DBIndexAddStandard("", "alerts", "timestamp")
                        DBIndexAddStandard("", "alerts", "name")
                        DBIndexAddStandard("", "verify_activities", "user_id")
                        DBIndexAddStandard("", "verify_activities", "processed")
                        DBIndexAddStandard("", "badge_activities", "user_id")
                        DBIndexAddStandard("", "badge_activities", "timestamp")
                        DBIndexAddStandard("", "badge_activities", "user_id,timestamp")

                        DBIndexAddStandard("badge_activities_unique", "badge_activities", "zone_end_id,zone_start_id,user_id,timestamp,badge_id,door_id,reader_id,entry_granted")
                        DBIndexAddStandard("muster_activities_user_id", "muster_activities", "user_id,id")
                        DBIndexAddStandard("", "muster_activities", "processed")
                        DBIndexAddStandard("", "pictures", "employee_no")
                        DBIndexAddStandard("pictures_user_id", "pictures", "user_id, id")
                        DBIndexAddStandard("", "server_logs", "source")
                        DBIndexAddStandard("", "server_logs", "type")
                        DBIndexAddStandard("", "server_logs", "created_at")
                        DBIndexAddStandard("", "server_logs", "acknowledged")
                        DBIndexAddStandard("", "badges", "user_id")
                        DBIndexAddStandard("", "badges", "badge_no")
                        DBIndexAddStandard("", "groups_users", "user_id")
                        DBIndexAddStandard("", "groups_users", "group_id")
                        DBIndexAddStandard("", "groups_users", "external_data")
                        DBIndexAddStandard("", "groups_users", "external_data_2")
                        DBIndexAddStandard("", "groups_zones", "group_id,zone_id")
                        DBIndexAddStandard("groups_readers_both", "groups_readers", "group_id,reader_id")
                        DBIndexAddStandard("", "groups_zones", "group_id,zone_id")
                        DBIndexAddStandard("", "users_zones", "user_id")
                        DBIndexAddStandard("", "users_zones", "zone_id")
                        DBIndexAddStandard("", "readers", "profile_id")

                        DBIndexAddStandard("user_first_and_last", "users", "last_name,first_name")
                        DBIndexAddStandard("", "users", "employee_no")
                        DBIndexAddStandard("", "user_occupancy", "id", , True)
                        DBIndexAddStandard("user_occupancy_current_zone_deleted_at", "user_occupancy", "deleted_at,current_zone_id")

                        DBIndexAddStandard("udfs_value", "users_udfs", "value")
                        DBIndexAddStandard("udf_ids", "users_udfs", "user_id,udf_id")

                        DBIndexAddStandard("logins_ntids_ntid_sid", "logins_ntids", "ntid, sid")
                        DBIndexAddStandard("activity_attachments_joins", "activity_attachments", "activity_type,activity_id")
                        DBIndexAddStandard("activity_attachments_activity_id", "activity_attachments", "activity_id")
                        DBIndexAddStandard("activity_attachments_activity_type", "activity_attachments", "activity_type")

                        DBIndexAddStandard("", "event_activities", "event_id")
                        DBIndexAddStandard("", "event_activities", "user_id")
                        DBIndexAddStandard("event_activities_both", "event_activities", "event_id,user_id")

                        DBIndexAddStandard("", "activities_for_data_managers", "dm_guid,processed")

                        DBIndexAddStandard("", "user_access_count", "user_id")

                        DBIndexAddStandard("", "logins", "user_id")

                        DBIndexAddStandard("", "reader_locations", "reader_id")

                        Dim asCols() As String = New String() {"id", "event_id", "reader_id", "zone_id", "badge_no", "badge_id", "valid", "invalid_reason", "user_id", "user_name", "timestamp", "deleted_at"}

                        ' Runs after all the DBIndexAddStandard calls above. Each entry is checked
                        ' for cancellation and then created on the shared connection, and the
                        ' first failure stops the loop.
                        For Each diIndex As cDb.DBIndexInfo In g_lstTablesIndexes
                            If g_bMigrationCancelled Then
                                sErr = "Migration Cancelled before Index " & diIndex.Name
                                bStatus = False : Exit For
                            End If
                            SplashAndLogStatus(modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_1113_Adding_Index_") & diIndex.Name, True)
                            If Not RunCreateIndex(diIndex, conn, trans, sErr) Then
                                bStatus = False
                                Exit For
                            End If
                        Next

                        If bStatus Then
                            Dim sCreateView As String = ""
                            ' The view text is chosen by connection type. For SQL Server it stays
                            ' empty.
                            If g_iConnType = DB_TYPES.SQLITE Then
                                sCreateView = "CREATE VIEW badge_activity_collater AS SELECT activity_in.badge_no as badge_no_in,activity_out.badge_no as badge_no_out,activity_in.user_id AS user_id, activity_in.zone_end_id AS zone_entered_id, activity_out.zone_start_id AS zone_exited_id, activity_in.reader_id AS reader_entered_id, activity_out.reader_id AS reader_exited_id, datetime(activity_in.timestamp,'localtime') AS timestamp_entered, datetime(activity_out.timestamp,'localtime') AS timestamp_exited, activity_in.id AS badge_activity_id_entered, activity_out.id AS badge_activity_id_exited,CASE WHEN activity_out.entry_granted IS NULL THEN 'Null' WHEN activity_out.entry_granted THEN 'Granted' ELSE 'DENIED' END as out_entry_granted, CASE WHEN activity_in.entry_granted IS NULL THEN 'Null' WHEN activity_in.entry_granted THEN 'Granted' ELSE 'DENIED' END as in_entry_granted,              (CASE WHEN activity_out.timestamp IS NULL THEN strftime('%s', 'now') ELSE strftime('%s', activity_out.timestamp) END - strftime('%s', activity_in.timestamp))  as total_seconds,  companies.id AS company_id   from badge_activities activity_in  left join badge_activities activity_out on               activity_out.id = activity_in.paired_activity_id left join users on users.id = activity_in.user_id  left join companies on users.company_id = companies.id where activity_in.entry_granted AND activity_in.deleted_at IS NULL order by activity_in.timestamp"
                            ElseIf g_iConnType = DB_TYPES.MYSQL Then
                                sCreateView = "CREATE ALGORITHM=UNDEFINED DEFINER=`root`@`localhost` SQL SECURITY DEFINER VIEW `badge_activity_collater` AS select `badge_in`.`user_id` AS `user_id`,`badge_in`.`zone_end_id` AS `zone_entered_id`,`badge_out`.`zone_start_id` AS `zone_exited_id`,`badge_in`.`timestamp` AS `timestamp_entered`,`badge_out`.`timestamp` AS `timestamp_exited`,`badge_in`.`id` AS `badge_activity_id_entered`,`badge_out`.`id` AS `badge_activity_id_exited`,(unix_timestamp(if(isnull(`badge_out`.`timestamp`),now(),`badge_out`.`timestamp`)) - unix_timestamp(`badge_in`.`timestamp`)) AS `total_seconds`,`companies`.`id` AS `company_id` from (((`badge_activities` `badge_in` left join `badge_activities` `badge_out` on(((`badge_in`.`user_id` = `badge_out`.`user_id`) and (`badge_in`.`timestamp` < `badge_out`.`timestamp`) and (`badge_out`.`id` = (select `badge_inner`.`id` AS `id` from `badge_activities` `badge_inner` where ((`badge_inner`.`timestamp` > `badge_in`.`timestamp`) and (`badge_inner`.`user_id` = `badge_in`.`user_id`)) order by `badge_inner`.`timestamp` limit 1)) and (`badge_in`.`zone_end_id` = `badge_out`.`zone_start_id`) and (`badge_out`.`deleted_at` IS NULL)))) left join `users` on((`users`.`id` = `badge_in`.`user_id`))) left join `companies` on((`users`.`company_id` = `companies`.`id`))) where (`badge_in`.`deleted_at` IS NULL) order by `badge_in`.`timestamp`"
                            End If
                            ' Only the SQLite path creates or replaces the view.
                            If g_iConnType = DB_TYPES.SQLITE Then
                                SplashAndLogStatus(modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_1156_Creating_View_for_Badge_Activities"), True)
                                'Compare Table Schema and drop if necessary
                                'Actually compare before the last ")" in case changes to unique key .e.g. 
                                Dim sSchema As String = GetTableSchema("badge_activity_collater", conn)
                                ' Compares the stored view text with the new one up to just before
                                ' the character that precedes each text's last ")". A view whose
                                ' definition differs earlier is dropped so that it can be rebuilt.
                                ' An empty schema means no view exists yet, so nothing is dropped.
                                If sSchema <> "" AndAlso sSchema.Substring(0, sSchema.LastIndexOf(")") - 1) <> sCreateView.Substring(0, sCreateView.LastIndexOf(")") - 1) Then
                                    ExecuteNonQuery("DROP VIEW IF EXISTS badge_activity_collater", "", conn, trans)
                                End If
                                If g_iConnType = DB_TYPES.SQLITE Then
                                    ' IF NOT EXISTS keeps an unchanged view in place and creates
                                    ' it after a drop or on a new database.
                                    sCreateView = sCreateView.Replace("CREATE VIEW", "CREATE VIEW IF NOT EXISTS")
                                ElseIf g_iConnType = DB_TYPES.MYSQL Then
                                    sCreateView = sCreateView.Replace("CREATE ", "CREATE OR REPLACE ")
                                End If
                                ' A negative result from ExecuteNonQuery is taken as failure. sErr
                                ' then holds the reason, and the version write-back later restores
                                ' the earlier version.
                                If ExecuteNonQuery(sCreateView, sErr, conn, trans) < 0 Then
                                    bStatus = False
                                End If
                            End If
                        End If

                        ' Reached whenever all tables were verified, even if an index or the view
                        ' failed earlier, so the default rows are still ensured.
                        SplashAndLogStatus(modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_1173_Ensuring_Database_Initial_Entries_Exist"), True)
                        CreateXPEDefaultData(conn, trans)

                        ' A commit is attempted only when a transaction object exists. Without
                        ' one, each statement above took effect as it ran.
                        If trans IsNot Nothing Then
                            SplashAndLogStatus(modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_1179_Committing_DB_Update_Transaction"), True)
                            trans.Commit()
                            trans.Dispose() : trans = Nothing
                        End If

                        ' The connection is closed and cleared here, so the Finally block finds
                        ' nothing left to close on the success path.
                        If conn.State = ConnectionState.Open Then
                            conn.Close()
                            conn.Dispose()
                            conn = Nothing
                        End If

                        ' Only the picture and external-user triggers are recreated, and only when
                        ' every step above succeeded. By this point the local connection variable
                        ' is Nothing.
                        If bStatus Then
                            PicturesTriggersCreate(conn, trans, sErr)
                            ExternalUsersTriggersCreate(conn, trans, sErr)
                        End If

                    End If


                End If
            End If

        Catch ex As Exception
            ' Any exception is turned into a localized message with the full exception text,
            ' logged, and the run is marked failed. Finally still closes the connection.
            sErr = modXPEFormHelpers.GetLocalizedResource("modDatabaseXPE_1204_Error_during_CreateDatabaseTables_") & vbCrLf & modGeneral.GetExceptionText(ex)
            AddToAppSpecificDatabaseLog(sErr, Logging.LOG_TYPE.ERROR)
            bStatus = False
        Finally
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        ' On success the stored version becomes the target. On failure it falls back to
        ' iDBVerStart when positive, otherwise to the version read at the start. For example, with
        ' before=40, start=0 and a failure, it becomes 40.
        If g_Settings IsNot Nothing Then
            If bStatus Then
                g_Settings.DBVersion = iDBVerNew
            Else
                If iDBVerStart > 0 Then
                    g_Settings.DBVersion = iDBVerStart
                Else
                    g_Settings.DBVersion = iDBVerBefore
                End If
            End If
        End If

        bReturn = bStatus
        Return bReturn
    End Function

    ''' <summary>
    ''' Returns the id of the active reader for sGuid, or -1 on failure. sReaderName returns the
    ''' stored name when a reader is found, otherwise the default "Client Reader : " plus the
    ''' computer name. sErr is local, so the caller sees only the -1.
    ''' </summary>
    Public Function FindOrCreateClientReader(ByVal sComputerName As String, ByVal sGuid As String, Optional ByVal conn As DbConnection = Nothing, Optional ByVal trans As DbTransaction = Nothing, Optional ByRef sReaderName As String = "") As Integer
        Dim iRet As Integer = -1
        Dim sSql As String = ""
        Dim sErr As String = ""

        sReaderName = "Client Reader : " & sComputerName
        ' Single quotes are doubled because the guid is placed straight into SQL literals. For
        ' example, a guid ab'c becomes 'ab''c'.
        Dim sGuidSql As String = Replace(sGuid, "'", "''")
        ' Only rows not soft-deleted and with a non-zero server_reader flag match. When several
        ' rows share the guid, the first row returned is used.
        Dim rows As DataRowCollection = GetDataRowsBySQL("SELECT id,name from readers where deleted_at IS NULL and server_reader <> 0 and guid='" & sGuidSql & "'", conn, trans, sErr)
        If rows IsNot Nothing AndAlso rows.Count > 0 Then
            iRet = modGeneral.NullToInteger(rows(0)("id"), -1)
            sReaderName = modGeneral.NullToString(rows(0)("name"), "")
        End If
        If iRet = -1 Then
            'Create Reader
            Dim sUpdated As String = Strings.Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss")
            sSql = "INSERT INTO readers (name,guid,server_reader,created_at,updated_at) VALUES('" & Replace(sReaderName, "'", "''") & "','" & sGuidSql & "',1,'" & sUpdated & "','" & sUpdated & "');"
            Dim rowsi As DataRowCollection
            ' A result of 0 rows affected is treated as a failed insert.
            If ExecuteNonQuery(sSql, "", conn, trans) = 0 Then
                sErr = "Error inserting into database."
                Return -1
            End If
            ' The re-read uses the guid alone, without the server_reader filter, to fetch the id
            ' the database just assigned. A missing row returns -1.
            rowsi = GetDataRowsBySQL("SELECT id,name from readers where deleted_at IS NULL and guid='" & sGuidSql & "'", conn, trans, sErr)
            If rowsi IsNot Nothing AndAlso rowsi.Count > 0 Then
                iRet = modGeneral.NullToInteger(rowsi(0)("id"), -1)
                sReaderName = modGeneral.NullToString(rowsi(0)("name"), "")
            Else
                sErr = "Error inserting reader into database: " & sErr
                Return -1
            End If
        End If
        Return iRet
    End Function


    ''' <summary>
    ''' Same find-or-create flow as the client version. The guid here comes from the device id of
    ''' this machine and the default name from its computer name, so each server gets one reader row
    ''' keyed on that id.
    ''' </summary>
    Public Function FindOrCreateServerReader(Optional ByVal conn As DbConnection = Nothing, Optional ByVal trans As DbTransaction = Nothing, Optional ByRef sReaderName As String = "") As Integer
        Dim iRet As Integer = -1
        Dim sSql As String = ""
        Dim sErr As String = ""

        sReaderName = "Server Reader : " & My.Computer.Name

        Dim sGuid As String = Ralvaria.Encryption.DeviceManagement.GetDeviceId()
        Dim sGuidSql As String = Replace(sGuid, "'", "''")


        ' The lookup needs a non-deleted row with a non-zero server_reader flag. A soft-deleted
        ' row with the same guid is ignored, and a new one is inserted.
        Dim rows As DataRowCollection = GetDataRowsBySQL("SELECT id,name from readers where deleted_at IS NULL and server_reader <> 0 and guid='" & sGuidSql & "'", conn, trans, sErr)
        If rows IsNot Nothing AndAlso rows.Count > 0 Then
            iRet = modGeneral.NullToInteger(rows(0)("id"), -1)
            sReaderName = modGeneral.NullToString(rows(0)("name"), "")
        End If
        If iRet = -1 Then
            'Create Reader
            Dim sUpdated As String = Strings.Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss")
            ' The new row is flagged as a server reader with the value 1 and gets matching
            ' created_at and updated_at UTC timestamps.
            sSql = "INSERT INTO readers (name,guid,server_reader,created_at,updated_at) VALUES('" & Replace(sReaderName, "'", "''") & "','" & sGuidSql & "',1,'" & sUpdated & "','" & sUpdated & "');"
            Dim rowsi As DataRowCollection
            If ExecuteNonQuery(sSql, "", conn, trans) = 0 Then
                sErr = "Error inserting into database."
                Return -1
            End If
            ' The id is read back by guid, and the stored name replaces the default in
            ' sReaderName. If no row comes back, -1 is returned even though the insert reported
            ' success.
            rowsi = GetDataRowsBySQL("SELECT id,name from readers where deleted_at IS NULL and guid='" & sGuidSql & "'", conn, trans, sErr)
            If rowsi IsNot Nothing AndAlso rowsi.Count > 0 Then
                iRet = modGeneral.NullToInteger(rowsi(0)("id"), -1)
                sReaderName = modGeneral.NullToString(rowsi(0)("name"), "")
            Else
                sErr = "Error inserting reader into database: " & sErr
                Return -1
            End If
        End If
        Return iRet
    End Function


#End Region

End Module
