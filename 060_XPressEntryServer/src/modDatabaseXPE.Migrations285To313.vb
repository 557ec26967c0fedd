' Runs the schema and data migrations numbered 285 to 313, each as a RunMigrationNNN function that
' takes a connection, a transaction and a ByRef error string and returns True on success.
' Migrations 285, 287 and 305 ignore the connection they are given. They open their own connection
' from g_sConn, run all their work in one transaction, and commit or roll back before disposing
' both. The other migrations run on the caller's connection and transaction. Column changes are
' guarded by reading an empty result set and checking its column names, so a rerun skips work
' already done. Migration 285 replaces record_deleted flags with deleted_at through
' ConvertRecordDeletedToDeletedAt, and 287 rewrites stored report SQL to match through
' ReplaceRecordDeleted.
Imports System.Data.Common
Imports DataManagerBase.modDataManagerEnums
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Partial Module modDatabaseXPE

    ''' <summary>
    ''' Adds application tracking, dirty/created flags and retry columns to four activity and
    ''' picture tables, removes two columns from badge_activities, converts soft deletes to
    ''' deleted_at, and records a new per-table version as an extended property. All of this goes
    ''' through one private transaction, which is committed only when bRet ends True.
    ''' </summary>
    Private Function RunMigration285(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False

        Try
            ' conn and trans are ByVal parameters, so replacing them here leaves the caller's
            ' objects untouched. Every statement below runs on the new connection instead.
            trans = Nothing
            conn = NewDBConnection(g_sConn)

            conn.Open()

            trans = conn.BeginTransaction

            Dim dt As DataTable
            Dim sSQL As String

            ' TOP 0 returns no rows but carries the table's column list. That lets
            ' Columns.Contains decide which ALTERs are still needed. When the read fails, dt is
            ' Nothing and this table's block is skipped.
            dt = GetDataTableBySQL("SELECT TOP 0 * FROM pictures", conn, trans, sErr)
            If dt IsNot Nothing Then
                '======== Pictures table =========
                If Not dt.Columns.Contains("application_id") Then
                    sSQL = "ALTER TABLE pictures ADD application_id INTEGER DEFAULT 0"
                    ExecuteNonQuery(sSQL, sErr, conn, trans)
                End If
                If Not dt.Columns.Contains("record_dirty") Then
                    ' Giving a NOT NULL column a default lets the ALTER succeed on a table that
                    ' already has rows, because existing rows are filled with 0.
                    sSQL = "ALTER TABLE pictures ADD record_dirty BIT DEFAULT 0 NOT NULL"
                    ExecuteNonQuery(sSQL, sErr, conn, trans)
                End If
                If Not dt.Columns.Contains("record_created") Then
                    sSQL = "ALTER TABLE pictures ADD record_created BIT DEFAULT 0 NOT NULL"
                    ExecuteNonQuery(sSQL, sErr, conn, trans)
                End If
            End If

            '======== Badge Activities Table =========
            dt = GetDataTableBySQL("SELECT TOP 0 * FROM badge_activities", conn, trans, sErr)
            If dt IsNot Nothing Then

                If Not dt.Columns.Contains("application_id") Then
                    sSQL = "ALTER TABLE badge_activities ADD application_id INTEGER DEFAULT 0"
                    ExecuteNonQuery(sSQL, sErr, conn, trans)
                End If
                If Not dt.Columns.Contains("retry_count") Then
                    sSQL = "ALTER TABLE badge_activities ADD retry_count INTEGER DEFAULT 0"
                    ExecuteNonQuery(sSQL, sErr, conn, trans)
                End If
                ' The column is dropped only if it is still present, so a second run does nothing
                ' here.
                If dt.Columns.Contains("occupancy") Then
                    'MySQL and SQLlite suggest keeping this column, because the constrains are horrible to remove/change
                    'only SQL Server wants to remove both column and its constrain, so we will remove both here
                    Dim dtConstr As DataTable = GetDataTableBySQL("SELECT name FROM sys.DEFAULT_CONSTRAINTS WHERE PARENT_OBJECT_ID = OBJECT_ID('badge_activities') AND PARENT_COLUMN_ID = (SELECT column_id FROM sys.columns WHERE NAME = N'occupancy' AND object_id = OBJECT_ID(N'badge_activities'))", conn, trans, sErr)
                    If dtConstr IsNot Nothing AndAlso dtConstr.Rows.Count > 0 Then
                        Dim sConstraint As String = NullToString(dtConstr.Rows(0)("name"), "")
                        If sConstraint <> "" Then
                            ' The name is wrapped in brackets so that generated names containing
                            ' unusual characters still parse. This drop must come before the DROP
                            ' COLUMN below.
                            sSQL = "ALTER TABLE badge_activities DROP CONSTRAINT [" & sConstraint & "]"
                            ExecuteNonQuery(sSQL, sErr, conn, trans)
                        End If
                    End If

                    sSQL = "ALTER TABLE badge_activities DROP COLUMN occupancy"
                    ExecuteNonQuery(sSQL, sErr, conn, trans)
                End If
                If dt.Columns.Contains("destination") Then
                    sSQL = "ALTER TABLE badge_activities DROP COLUMN destination"
                    ExecuteNonQuery(sSQL, sErr, conn, trans)
                End If
                If Not dt.Columns.Contains("ignore_occupancy_update") Then
                    sSQL = "ALTER TABLE badge_activities ADD ignore_occupancy_update BIT DEFAULT 0 NOT NULL"
                    ExecuteNonQuery(sSQL, sErr, conn, trans)
                End If
            End If


            '======== muster_activities table =========
            dt = GetDataTableBySQL("SELECT TOP 0 * FROM muster_activities", conn, trans, sErr)
            If dt IsNot Nothing Then

                If Not dt.Columns.Contains("application_id") Then
                    sSQL = "ALTER TABLE muster_activities ADD application_id INTEGER DEFAULT 0"
                    ExecuteNonQuery(sSQL, sErr, conn, trans)
                End If

                If Not dt.Columns.Contains("external_id") Then
                    sSQL = "ALTER TABLE muster_activities ADD external_id VARCHAR(255)"
                    ExecuteNonQuery(sSQL, sErr, conn, trans)
                End If

                If Not dt.Columns.Contains("external_data") Then
                    sSQL = "ALTER TABLE muster_activities ADD external_data VARCHAR(255)"
                    ExecuteNonQuery(sSQL, sErr, conn, trans)
                End If

                If Not dt.Columns.Contains("muster_site_id") Then
                    sSQL = "ALTER TABLE muster_activities ADD muster_site_id INTEGER"
                    ExecuteNonQuery(sSQL, sErr, conn, trans)
                End If

            End If


            '======== verify_activities table =========
            dt = GetDataTableBySQL("SELECT TOP 0 * FROM verify_activities", conn, trans, sErr)
            If dt IsNot Nothing Then
                If Not dt.Columns.Contains("application_id") Then
                    sSQL = "ALTER TABLE verify_activities ADD application_id INTEGER DEFAULT 0"
                    ExecuteNonQuery(sSQL, sErr, conn, trans)
                End If
            End If

            ' pictures is passed first with False. The other three tables get True, and each table
            ' is then stamped with its own version number: 3, 5, 4 and 2.
            bRet = ConvertRecordDeletedToDeletedAt("pictures", False, conn, trans, sErr)
            AddOrUpdateExtendedPropertyDBVersion("pictures", 3, conn, trans)

            bRet = ConvertRecordDeletedToDeletedAt("badge_activities", True, conn, trans, sErr)
            AddOrUpdateExtendedPropertyDBVersion("badge_activities", 5, conn, trans)

            bRet = ConvertRecordDeletedToDeletedAt("muster_activities", True, conn, trans, sErr)
            AddOrUpdateExtendedPropertyDBVersion("muster_activities", 4, conn, trans)

            bRet = ConvertRecordDeletedToDeletedAt("verify_activities", True, conn, trans, sErr)
            AddOrUpdateExtendedPropertyDBVersion("verify_activities", 2, conn, trans)

            ' Reaching this line means no exception was thrown, including the ones
            ' ConvertRecordDeletedToDeletedAt raises when a statement fails.
            bRet = True

        Catch ex As Exception
            bRet = False
            sErr = ex.Message
        Finally
            ' Commit happens only on success; any exception leaves bRet False and the transaction
            ' is rolled back instead.
            If bRet AndAlso trans IsNot Nothing Then
                trans.Commit()
            ElseIf trans IsNot Nothing Then
                trans.Rollback()
            End If

            If trans IsNot Nothing Then
                trans.Dispose()
                trans = Nothing
            End If

            ' Closes and disposes the connection this method opened itself.
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Adds a deleted_at column if it is missing. For every table except pictures, it then copies
    ''' the old record_deleted flags into deleted_at and drops record_deleted. The drop decision is
    ''' made by table name. Any failed statement throws with sErr as the message, so the calling
    ''' migration's Catch rolls back. The function returns True whenever nothing threw, including
    ''' when the schema read returned Nothing and nothing was done.
    ''' </summary>
    Private Function ConvertRecordDeletedToDeletedAt(sTableName As String, bRemoveRecordDeleted As Boolean, conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim dt As DataTable
        Dim sSQL As String = ""
        sSQL = "SELECT TOP 0 * FROM " & sTableName
        dt = GetDataTableBySQL(sSQL, conn, trans, sErr)
        If dt IsNot Nothing Then
            If Not dt.Columns.Contains("deleted_at") Then
                ' The column type depends on the connection type: DATETIME2 on SQL Server, TICKS
                ' otherwise.
                If g_iConnType = DB_TYPES.SQLSERVER Then
                    sSQL = "ALTER TABLE " & sTableName & " ADD deleted_at DATETIME2 "
                Else
                    sSQL = "ALTER TABLE " & sTableName & " ADD deleted_at TICKS"
                End If
                ' ExecuteNonQuery returns -1 on failure here. Throwing turns that into an
                ' exception that the caller's transaction handling catches.
                If ExecuteNonQuery(sSQL, sErr, conn, trans) = -1 Then
                    Throw New Exception(sErr)
                End If
            End If

            If sTableName <> "pictures" Then
                ' dt was read before deleted_at was added, but that ALTER does not affect
                ' record_deleted, so this check is still accurate.
                If dt.Columns.Contains("record_deleted") Then
                    ' Rows flagged as deleted (any non-zero value) get a timestamp, while rows
                    ' with 0 or NULL keep deleted_at NULL. This must run before the DROP below, or
                    ' the flags would be lost.
                    sSQL = "UPDATE " & sTableName & " SET deleted_at=NOW() WHERE record_deleted<>0 AND record_deleted IS NOT NULL"
                    If ExecuteNonQuery(sSQL, sErr, conn, trans) = -1 Then
                        Throw New Exception(sErr)
                    End If

                    sSQL = "ALTER TABLE " & sTableName & " DROP COLUMN record_deleted"
                    If ExecuteNonQuery(sSQL, sErr, conn, trans) = -1 Then
                        Throw New Exception(sErr)
                    End If
                End If
            Else
                'We're keeping record deleted on pictures to remain backwards compatible with mobile pics table
            End If

        End If


        Return True
    End Function

    ''' <summary>
    ''' Rewrites soft-delete filters in stored report SQL from record_deleted tests to deleted_at IS
    ''' NULL. It uses exact text replacement, so only these five spellings, with this exact spacing
    ''' and parentheses, are changed; any other form passes through unchanged. For example, "WHERE
    ''' (ISNULL(ba.record_deleted,0) = 0)" becomes "WHERE  ba.deleted_at IS NULL ". Each replacement
    ''' is padded with spaces so it cannot merge with the tokens next to it.
    ''' </summary>
    Private Function ReplaceRecordDeleted(sSQL As String) As String
        sSQL = sSQL.Replace("muster_activities.record_deleted IS NULL", " muster_activities.deleted_at IS NULL ")
        sSQL = sSQL.Replace("(ISNULL(m1.record_deleted,0)=0)", " m1.deleted_at IS NULL ")
        sSQL = sSQL.Replace("(m2.record_deleted = 0 OR m2.record_deleted IS NULL)", " m2.deleted_at IS NULL ")
        sSQL = sSQL.Replace("(ISNULL(ba.record_deleted,0) = 0)", " ba.deleted_at IS NULL ")
        sSQL = sSQL.Replace("(m1.record_deleted = 0 OR m1.record_deleted IS NULL)", " m1.deleted_at IS NULL ")
        Return sSQL
    End Function

    ''' <summary>
    ''' Rewrites the stored queries of user-defined reports (is_default=0) with
    ''' ReplaceRecordDeleted, inside a private connection and transaction. Only columns whose text
    ''' actually changed are written back, through a parameterized UPDATE per row.
    ''' </summary>
    Private Function RunMigration287(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bRet As Boolean = True

        Try
            trans = Nothing
            conn = NewDBConnection(g_sConn)

            conn.Open()

            trans = conn.BeginTransaction

            Dim dt As DataTable = GetDataTableBySQL($"SELECT id, sql_query, sql_query_2, sql_query_3 FROM xpr_reports WHERE is_default=0", conn, trans, sErr)
            If dt IsNot Nothing Then
                For Each dr As DataRow In dt.Rows
                    Dim sQuery = NullToString(dr("sql_query"), "")
                    Dim sQuery2 = NullToString(dr("sql_query_2"), "")
                    Dim sQuery3 = NullToString(dr("sql_query_3"), "")

                    Dim sNewQuery1 = ReplaceRecordDeleted(sQuery)
                    Dim sNewQuery2 = ReplaceRecordDeleted(sQuery2)
                    Dim sNewQuery3 = ReplaceRecordDeleted(sQuery3)
                    Dim sSQL = ""
                    Dim paramList As New List(Of DbParameter)

                    ' The SET list is built only from changed columns. For example, if only
                    ' queries 2 and 3 changed, sSQL becomes "sql_query_2=@SQL2,sql_query_3=@SQL3".
                    ' The empty-string check keeps a comma from being placed before the first
                    ' item.
                    If sNewQuery1 <> sQuery Then
                        sSQL &= " sql_query=@SQL1"
                        paramList.Add(NewDbParameter("SQL1", DbType.String, sNewQuery1))
                    End If

                    If sNewQuery2 <> sQuery2 Then
                        If Not String.IsNullOrEmpty(sSQL) Then sSQL &= ","
                        sSQL &= "sql_query_2=@SQL2"
                        paramList.Add(NewDbParameter("SQL2", DbType.String, sNewQuery2))
                    End If

                    If sNewQuery3 <> sQuery3 Then
                        If Not String.IsNullOrEmpty(sSQL) Then sSQL &= ","
                        sSQL &= "sql_query_3=@SQL3"
                        paramList.Add(NewDbParameter("SQL3", DbType.String, sNewQuery3))
                    End If

                    ' A row whose three queries are all unchanged gets no UPDATE at all.
                    If Not String.IsNullOrEmpty(sSQL) Then
                        sSQL = "UPDATE xpr_reports SET " & sSQL & " WHERE id=@id"
                        paramList.Add(NewDbParameter("id", DbType.Int32, dr("id")))
                        If ExecuteNonQuery(sSQL, paramList, sErr, conn, trans) = -1 Then
                            ' Throwing stops the loop, and the Finally block rolls back the
                            ' updates already made for earlier rows. The result is that all
                            ' reports are rewritten or none are.
                            Throw New Exception("Failed to update reports: " & sErr)
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            bRet = False
            sErr = ex.Message
        Finally
            ' bRet starts True in this method, so the transaction commits whenever no exception
            ' occurred.
            If bRet AndAlso trans IsNot Nothing Then
                trans.Commit()
            ElseIf trans IsNot Nothing Then
                trans.Rollback()
            End If

            If trans IsNot Nothing Then
                trans.Dispose()
                trans = Nothing
            End If

            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Drops five certificate tables on the caller's connection and transaction. Each failed drop
    ''' is logged with its table name, and the method continues to the next one. It returns True in
    ''' every case.
    ''' </summary>
    Private Function RunMigration289(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim sSQL As String
        Dim iRowsAffected As Integer

        sSQL = "DROP TABLE certificates"
        iRowsAffected = ExecuteNonQuery(sSQL, sErr, conn, trans)
        If iRowsAffected < 0 Then
            DatabaseLogger.AddToDatabaseLog("Error during migration 289 dropping certificates : " & sErr, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
        End If

        sSQL = "DROP TABLE certificates_groups"
        iRowsAffected = ExecuteNonQuery(sSQL, sErr, conn, trans)
        If iRowsAffected < 0 Then
            DatabaseLogger.AddToDatabaseLog("Error during migration 289 dropping certificates_groups : " & sErr, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
        End If

        sSQL = "DROP TABLE certificates_users"
        iRowsAffected = ExecuteNonQuery(sSQL, sErr, conn, trans)
        If iRowsAffected < 0 Then
            DatabaseLogger.AddToDatabaseLog("Error during migration 289 dropping certificates_users : " & sErr, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
        End If

        sSQL = "DROP TABLE certificate_info_1"
        iRowsAffected = ExecuteNonQuery(sSQL, sErr, conn, trans)
        If iRowsAffected < 0 Then
            DatabaseLogger.AddToDatabaseLog("Error during migration 289 dropping certificate_info_1 : " & sErr, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
        End If

        sSQL = "DROP TABLE certificate_info_2"
        iRowsAffected = ExecuteNonQuery(sSQL, sErr, conn, trans)
        If iRowsAffected < 0 Then
            DatabaseLogger.AddToDatabaseLog("Error during migration 289 dropping certificate_info_2 : " & sErr, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
        End If
        Return True
    End Function


    ''' <summary>
    ''' Makes sure the groups table exists, then replaces NULL allows_reader_login values with 0.
    ''' The update's error text goes into a local variable that is not used afterward, and the
    ''' method returns True whatever happens.
    ''' </summary>
    Private Function RunMigration291(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        'The check above is different than db version because we changed the database way back with lots of migration versions between and this fix needs to run at least once
        CreateTableIfNecessary("groups", sErr, conn, trans)

        Dim sSQL As String = "UPDATE groups set allows_reader_login=0 WHERE allows_reader_login is NULL"
        Dim sErrDummy = ""
        ExecuteNonQuery(sSQL, sErrDummy)
        Return True
    End Function


    ''' <summary>
    ''' For one specific data manager type, converts the single CustomBadgeFormat setting into the
    ''' CustomBadgeFormats list and removes the old key. It runs on the caller's connection and
    ''' transaction. Any exception returns False with a message telling the operator that this step
    ''' can be skipped and the badge formats set by hand.
    ''' </summary>
    Private Function RunMigration301(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bRet As Boolean = True

        Try
            'AMAG Custom badge Format updates
            Dim dt As DataTable = GetDataTableBySQL("SELECT name, value FROM settings WHERE name = 'data_manager_type'", conn, trans, sErr)
            Dim eDataType As DATAMANAGER_TYPE = DATAMANAGER_TYPE.NONE
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' A missing or NULL value falls back to -1, which does not match the type checked
                ' below, so no change is made.
                eDataType = NullToInteger(dt.Rows(0)("value"), -1)
                If eDataType = DATAMANAGER_TYPE.AMAG Then
                    Dim dmSetting As Hashtable = GetOldDataManagerSetting(conn, trans) 'Handle must be open
                    ' Hashtable returns Nothing for a missing key, and IsNullOrEmpty treats that
                    ' the same as an empty string.
                    Dim sFormat As String = dmSetting.Item("CustomBadgeFormat")
                    If Not String.IsNullOrEmpty(sFormat) Then
                        ' The single old format becomes one list entry by adding a fixed prefix.
                        ' For example, a format "X" is stored as "0++ALL&&X", which overwrites any
                        ' existing CustomBadgeFormats value.
                        Dim sNewFormatList As String = "0++ALL&&" & sFormat
                        dmSetting.Item("CustomBadgeFormats") = sNewFormatList
                    End If
                    ' The old key is removed even when it was empty or absent, and removing a
                    ' missing key from a Hashtable does nothing.
                    dmSetting.Remove("CustomBadgeFormat")
                    SetOldDataManagerSetting(dmSetting, conn, trans, sErr)
                End If
            End If


        Catch ex As Exception
            bRet = False
            sErr = "Failed to migrate the AMAG custom badge format.  You can skip this migration (set to 302), but you will need to manually set your Custom Badge Formats in the AMAG Setup: " & ex.Message
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Collects the enable flag, the type and five last-run times from the settings table into the
    ''' old single data manager hashtable, then gives that hashtable a new GUID.
    ''' DataManagerSettingsList is reset to hold only this entry, or nothing when the type is NONE.
    ''' Finally, every row of datamanager_table_states is tagged with the same GUID so the existing
    ''' table states belong to this one manager.
    ''' </summary>
    Private Function RunMigration303(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        'GUID and setting cleanup
        Dim bRet As Boolean = False
        Try
            Dim dmSetting As Hashtable = GetOldDataManagerSetting(conn, trans) 'Handle must be open

            Dim bEnabled As Boolean = False
            Dim eType As DATAMANAGER_TYPE = DATAMANAGER_TYPE.NONE
            Dim sActSyncTime As String = ""
            Dim sOccSyncTime As String = ""
            Dim sPartialSyncTime As String = ""
            Dim sFullSyncTime As String = ""
            Dim sCustomSyncTime As String = ""
            Dim sql As String = "SELECT name, value FROM settings WHERE name IN('enable_data_manager', 'data_manager_type', 'data_manager_activity_sync_last_run', 'data_manager_occupancy_sync_last_run', 'data_manager_partial_sync_last_run', 'data_manager_full_sync_last_run', 'data_manager_custom_sync_last_run')"
            Dim dt As DataTable = GetDataTableBySQL(sql, conn, trans, sErr)
            ' When the query fails or finds no rows, the defaults stay in place: disabled, type
            ' NONE and empty sync times.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' Each row is matched by name. If a name appears more than once, the last row read
                ' wins.
                For Each dr As DataRow In dt.Rows
                    If NullToString(dr("name"), "") = "enable_data_manager" Then
                        bEnabled = NullToBoolean(dr("value"))
                    ElseIf NullToString(dr("name"), "") = "data_manager_type" Then
                        eType = NullToInteger(dr("value"), -1)
                        ' Values below NONE, including the -1 fallback used for NULL, are clamped
                        ' to NONE.
                        If eType < DATAMANAGER_TYPE.NONE Then eType = DATAMANAGER_TYPE.NONE
                    ElseIf NullToString(dr("name"), "") = "data_manager_activity_sync_last_run" Then
                        sActSyncTime = NullToString(dr("value"), "")
                    ElseIf NullToString(dr("name"), "") = "data_manager_occupancy_sync_last_run" Then
                        sOccSyncTime = NullToString(dr("value"), "")
                    ElseIf NullToString(dr("name"), "") = "data_manager_partial_sync_last_run" Then
                        sPartialSyncTime = NullToString(dr("value"), "")
                    ElseIf NullToString(dr("name"), "") = "data_manager_custom_sync_last_run" Then
                        sCustomSyncTime = NullToString(dr("value"), "")
                    ElseIf NullToString(dr("name"), "") = "data_manager_full_sync_last_run" Then
                        sFullSyncTime = NullToString(dr("value"), "")
                    End If
                Next
            End If

            Dim DMSettingList As List(Of Hashtable) = g_Settings.DataManagerSettingsList
            Dim newGuid As Guid = Guid.NewGuid()
            ' The list is emptied before this method's entry is added, so older entries are
            ' discarded. The result is assigned back through the property below.
            DMSettingList.Clear()

            dmSetting.Item("enable_data_manager") = bEnabled
            ' The name is the enum member's text, while data_manager_type stores the same value as
            ' an integer.
            dmSetting.Item("data_manager_name") = eType.ToString
            dmSetting.Item("dm_guid") = newGuid
            dmSetting.Item("data_manager_type") = CInt(eType)
            dmSetting.Item("data_manager_activity_sync_last_run") = sActSyncTime
            dmSetting.Item("data_manager_occupancy_sync_last_run") = sOccSyncTime
            dmSetting.Item("data_manager_partial_sync_last_run") = sPartialSyncTime
            dmSetting.Item("data_manager_full_sync_last_run") = sFullSyncTime
            dmSetting.Item("data_manager_custom_sync_last_run") = sCustomSyncTime
            ' When the type is NONE, nothing is added and the saved list is left empty.
            If (eType <> DATAMANAGER_TYPE.NONE) Then
                DMSettingList.Add(dmSetting)
            End If
            g_Settings.DataManagerSettingsList = DMSettingList

            ' set structure will take care of putting whichever is in the current settings into this old location

            'Only one datamanager at a time will be setup since datamanager does not allow for proper association for multiple table states
            'so when updating to this setting we should add the GUID to the existig mapping
            CreateTableIfNecessary("datamanager_table_states", sErr, conn, trans)
            ' The UPDATE has no WHERE clause, so every table-state row gets the same GUID that was
            ' stored in dmSetting above.
            Dim sGuidSQL As String = $"UPDATE datamanager_table_states set dm_guid='{newGuid.ToString}'"
            Dim sErrDummy As String = ""
            Dim iRows As Integer = ExecuteNonQuery(sGuidSQL, sErrDummy, conn, trans)
            ' The result depends only on this UPDATE. Its error text goes to sErrDummy and is
            ' copied to sErr on failure.
            If iRows < 0 Then
                sErr = sErrDummy
                bRet = False
            Else
                bRet = True
            End If
        Catch ex As Exception
            bRet = False
            sErr = ex.Message
        End Try
        Return bRet
    End Function


    ''' <summary>
    ''' Creates the pending_authentications and client_certificates tables and adds thumbnail_size
    ''' and tiny_size columns to pictures. It then fills the three size columns from the stored
    ''' binary lengths and stamps pictures as version 4. Each step runs only if the previous one
    ''' succeeded. The work runs in a private transaction that is committed or rolled back inside
    ''' the Try.
    ''' </summary>
    Private Function RunMigration305(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False

        Try
            trans = Nothing
            conn = NewDBConnection(g_sConn)

            conn.Open()

            trans = conn.BeginTransaction

            'xc-3715    Adding table for mapping clientCertificate to user
            bRet = CreateTableIfNecessary("pending_authentications", sErr, conn, trans)
            If bRet Then
                ' The second table is created only when the first succeeded, so bRet reflects the
                ' first failure.
                bRet = CreateTableIfNecessary("client_certificates", sErr, conn, trans)
            End If

            If bRet Then
                'Adding thumbnail_size & tiny_size columns to picture table
                Dim dt As DataTable = GetDataTableBySQL("SELECT TOP 0 * FROM pictures", conn, trans, sErr)
                If dt IsNot Nothing Then
                    bRet = True
                    If Not dt.Columns.Contains("thumbnail_size") Then
                        Dim sSQL As String = "ALTER TABLE pictures ADD thumbnail_size INT"
                        ExecuteNonQuery(sSQL, sErr, conn, trans)
                    End If
                    If Not dt.Columns.Contains("tiny_size") Then
                        Dim sSQL As String = "ALTER TABLE pictures ADD tiny_size INT"
                        ExecuteNonQuery(sSQL, sErr, conn, trans)
                    End If
                End If
            Else
                bRet = False    'something went wrong, table did not get created
            End If

            If bRet Then
                'If all is well
                Dim sSQL As String =
$"
        UPDATE pictures SET picture_size=DATALENGTH(picture) WHERE picture_size IS NULL
        UPDATE pictures SET thumbnail_size=DATALENGTH(thumbnail)
        UPDATE pictures SET tiny_size=DATALENGTH(tiny)
        "
                ' The three UPDATEs go as one batch. picture_size is filled only where it is NULL,
                ' while thumbnail_size and tiny_size are recomputed for every row. Success
                ' requires a non-negative result.
                bRet = ExecuteNonQuery(sSQL, sErr, conn, trans, 900) >= 0
                'Modify pictures version by  1
                AddOrUpdateExtendedPropertyDBVersion("pictures", "4", conn, trans)
            End If
            If bRet Then
                trans.Commit()
            Else
                trans.Rollback()
            End If

            ' Clearing trans after the commit or rollback keeps the Finally block from rolling
            ' back a second time.
            trans.Dispose()
            trans = Nothing

        Catch ex As Exception
            bRet = False
            sErr = ex.Message
        Finally

            ' trans is still set here only when an exception was thrown before it was cleared
            ' above, so a transaction left open by a failure is rolled back.
            If trans IsNot Nothing Then
                trans.Rollback()
                trans.Dispose()
                trans = Nothing
            End If

            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Makes sure the readers table exists, then sets card_and_pin_mode to 0 on every reader. It
    ''' returns False only if that update fails.
    ''' </summary>
    Private Function RunMigration307(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        'The check above is different than db version because we changed the database way back with lots of migration versions between and this fix needs to run at least once
        CreateTableIfNecessary("readers", sErr, conn, trans)

        Dim sSQL As String = "UPDATE readers set card_and_pin_mode=0"
        If ExecuteNonQuery(sSQL, sErr, conn, trans) < 0 Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Copies each non-deleted user's zone and last-seen data into user_occupancy. The presence of
    ''' current_zone_id on users serves as the sign that this copy has not been done yet.
    ''' </summary>
    Private Function RunMigration313(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False
        CreateTableIfNecessary("user_occupancy", sErr, conn, trans)
        ' Validation
        ' user_occupancy_table is already null here so lets check the users to see if this migration has run yet
        Dim dt As DataTable = GetDataTableBySQL("SELECT TOP 1 * from USERS", conn, trans, sErr)
        If dt.Columns.Contains("current_zone_id") Then ' if Columns is removed then migration has run already
            ' Emptying user_occupancy first keeps a rerun from inserting the same ids twice.
            Dim sSQL As String = "TRUNCATE TABLE user_occupancy"
            Dim iResult As Integer = ExecuteNonQuery(sSQL, sErr, conn, trans)
            If iResult >= 0 Then
                bRet = True
            Else
                bRet = False
            End If
            'Populate data for all current users
            sSQL = "INSERT INTO user_occupancy (id,external_id,external_data, current_zone_id,current_zone_timestamp,last_seen_reader_id,last_seen_timestamp,updated_at)
                          SELECT id,external_id,external_data, current_zone_id,current_zone_timestamp,last_seen_reader_id,last_seen_timestamp,NOW() FROM users WHERE deleted_at IS NULL "
            ' updated_at is set by NOW() in the INSERT, and the returned value follows this
            ' INSERT's result, whatever the TRUNCATE returned.
            iResult = ExecuteNonQuery(sSQL, sErr, conn, trans)
            If iResult >= 0 Then
                bRet = True
            Else
                bRet = False
            End If
        Else
            'migration for this already ran
            bRet = True
        End If

        Return bRet
    End Function

End Module
