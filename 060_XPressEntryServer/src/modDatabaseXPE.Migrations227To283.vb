' Upgrades the database schema and data, one numbered step per function. Steps 227, 230, 243, 278,
' 280 and 282 ignore the passed connection and open their own from g_sConn with a private
' transaction. They commit only when the whole step succeeds, roll back otherwise, and always
' close and dispose that connection. Steps 260 and 270 run on the caller's connection and
' transaction, and 283 touches nothing. Data flows from settings and legacy columns into new
' tables (udfs, users_udfs, muster_sites and its zone tables, datamanager_table_states), and 278
' must run before 280 because 280 drops the mustering_groups table that 278 reads.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports DataManagerBase.modDataManagerEnums
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Models
Imports Ralvaria.Utilities.modGeneral
Imports XPressEntry.modXPEEnums
Imports Ralvaria.Utilities.modXPEResources
Imports Ralvaria.Encryption.modEncryption

Partial Module modDatabaseXPE

#Region "Migrations"

    ''' <summary>
    ''' Moves the ten UDF definitions into the udfs table, then copies every live user's non-empty
    ''' user_field_data_1..10 values into users_udfs. All of this happens in one transaction, so any
    ''' insert failure, thrown as an exception, undoes both tables together.
    ''' </summary>
    Private Function RunMigration227(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = False

        SplashAndLogStatus(GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 227", True)

        Try

            ' The passed conn and trans are replaced by a fresh connection on g_sConn. Because
            ' they are ByVal, the caller's objects are untouched and this step commits
            ' independently of them.
            trans = Nothing
            conn = NewDBConnection(g_sConn)
            conn.Open()
            trans = conn.BeginTransaction()
            bSuccess = CreateTableIfNecessary("udfs", sErr, conn, trans)

            If bSuccess Then
                '1. Get the UDF data from the settings table.
                ' - Save it into the new table udfs
                ' - Track the external_id so that is can be updated on the users_udfs table
                '2. Get the UDF data from the users table, via the cardholder_custom.user_field_data_* fields and save it into the users_udfs table


                ' Step 1
                Dim udfs As New List(Of UDFWithType)
                ' List order fixes display_index: NCUDF1 gets 1 and NCUDF10 gets 10, and all ten
                ' are inserted even when a definition is empty.
                udfs.Add(g_Settings.NCUDF1)
                udfs.Add(g_Settings.NCUDF2)
                udfs.Add(g_Settings.NCUDF3)
                udfs.Add(g_Settings.NCUDF4)
                udfs.Add(g_Settings.NCUDF5)
                udfs.Add(g_Settings.NCUDF6)
                udfs.Add(g_Settings.NCUDF7)
                udfs.Add(g_Settings.NCUDF8)
                udfs.Add(g_Settings.NCUDF9)
                udfs.Add(g_Settings.NCUDF10)

                Dim lColumns As New List(Of String)
                Dim lSqlParams As New List(Of Object)
                ' The order of these column names must match the order of the values added to
                ' lSqlParams for each UDF below, since InsertRecord pairs them by position.
                lColumns.Add("external_id")
                lColumns.Add("name")
                lColumns.Add("display_index")
                lColumns.Add("udf_type")
                lColumns.Add("show_globally")
                lColumns.Add("lookup_table")
                lColumns.Add("lookup_field")
                lColumns.Add("lookup_value")
                lColumns.Add("created_at")
                lColumns.Add("updated_at")

                Dim htExternalIds As New Hashtable
                Dim htUDid As Hashtable 'htUDid stands for hash table to update users_udfs via their external_id
                ' Builds htExternalIds from the old customFields mapping, keyed by field number.
                ' For example, {"Department" => "user_field_data_2"} gives htExternalIds(2) =
                ' "Department". A suffix CInt cannot convert throws, which is caught below and
                ' rolls the step back.
                htUDid = GetOldDataManagerSetting(conn, trans)
                If htUDid IsNot Nothing AndAlso htUDid.ContainsKey("customFields") Then
                    Dim htCustomFields As Hashtable = htUDid("customFields")
                    For Each de As DictionaryEntry In htCustomFields
                        If de.Value.ToString.Contains("user_field_data_") Then
                            htExternalIds(CInt(de.Value.ToString.Replace("user_field_data_", ""))) = de.Key
                        End If
                    Next
                End If

                Dim iDisplayIndex As Integer = 1
                For i As Integer = 0 To udfs.Count - 1
                    Dim udf As UDFWithType = udfs(i) 'Get the UDF details
                    ' The data manager type is re-read for each UDF. When it is zero or less, no
                    ' external id is looked up and the udfs row gets a null external_id.
                    Dim dmt As DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE = LoadDMTypeFromSetting(conn, trans)
                    Dim sExternalId As String = ""
                    If dmt > 0 Then
                        'update from udf on users usertable
                        Dim udf_index As Integer = i + 1
                        ' A field number mapped in customFields wins. Otherwise
                        ' GetExternalNameFromUDF derives the name from the type and the one-based
                        ' number.
                        If htExternalIds.ContainsKey(udf_index) Then
                            sExternalId = htExternalIds(udf_index)
                        Else
                            sExternalId = GetExternalNameFromUDF(dmt, i + 1)
                        End If
                    End If

                    'Insert into udfs table
                    If Not String.IsNullOrEmpty(sExternalId) Then
                        lSqlParams.Add(sExternalId)
                    Else
                        lSqlParams.Add(Nothing)
                    End If
                    lSqlParams.Add(udf.sName)
                    lSqlParams.Add(iDisplayIndex)
                    lSqlParams.Add(udf.iType)
                    lSqlParams.Add(udf.bShowGlobally)
                    lSqlParams.Add(udf.sLookupTable)
                    lSqlParams.Add(udf.sLookupField)
                    lSqlParams.Add(udf.sLookupValue)
                    lSqlParams.Add(UtcNowForDBInsert)
                    lSqlParams.Add(UtcNowForDBInsert)

                    Dim id As Integer = -1
                    bSuccess = InsertRecord(lColumns, lSqlParams, "udfs", g_sConn, 0, conn, trans, sErr, False, id)

                    If Not bSuccess Then
                        Throw New Exception("Failed to insert UDF from Settings: " & sErr)
                    Else
                        ' Clearing after each successful insert keeps exactly ten values per row
                        ' in step with lColumns. A failed insert throws instead, so the list is
                        ' never reused half-filled.
                        lSqlParams.Clear()
                    End If
                    iDisplayIndex += 1

                Next


                ' users_udfs is created only after every udfs row is inserted. If creation fails,
                ' the exception below also rolls back the udfs inserts.
                bSuccess = CreateTableIfNecessary("users_udfs", sErr, conn, trans)
                ' Step 2
                If bSuccess Then
                    ' Only users with deleted_at IS NULL are migrated, and the column list limits
                    ' the per-user loop to id, external_id and the ten data fields.
                    Dim dt As DataTable = GetDataTableBySQL("SELECT id, external_id, user_field_data_1, user_field_data_2, user_field_data_3, user_field_data_4, user_field_data_5,user_field_data_6, user_field_data_7, user_field_data_8, user_field_data_9, user_field_data_10 FROM users WHERE deleted_at IS NULL", conn, trans, sErr)
                    If dt IsNot Nothing Then

                        lColumns.Clear()
                        'Now add the UDFs to each user
                        lColumns.Add("external_id")
                        ' These six names pair by position with the six values added per field
                        ' below.
                        lColumns.Add("user_id")
                        lColumns.Add("udf_id")
                        lColumns.Add("value")
                        lColumns.Add("created_at")
                        lColumns.Add("updated_at")
                        For Each dr As DataRow In dt.Rows
                            lSqlParams.Clear()
                            Dim iUserId As Integer = -1
                            iUserId = NullToInteger(dr("id"), -1)
                            For Each dc As DataColumn In dt.Columns
                                ' id and external_id are skipped, so only the user_field_data
                                ' columns produce users_udfs rows.
                                If dc.ColumnName = "id" OrElse dc.ColumnName = "external_id" Then
                                    Continue For
                                End If
                                Dim sUDFValue As String = NullToString(dr(dc), "")
                                ' Null or empty field values create no row, so a user with no UDF
                                ' data gets no users_udfs entries.
                                If String.IsNullOrEmpty(sUDFValue) Then
                                    Continue For
                                End If
                                lSqlParams.Clear()
                                ' The numeric suffix of the column name, for example "3" from
                                ' user_field_data_3, becomes udf_id. This is the same number step
                                ' 1 used as display_index.
                                Dim sUserFieldDataIndex As String = dc.ColumnName.Replace("user_field_data_", "")
                                Dim sExternalId As String = ""

                                'We need the users_udfs id as well as user id and udf number
                                Dim usersudfsId As String = NullToString(dr("id"), "")
                                If Not String.IsNullOrEmpty(usersudfsId) AndAlso Not String.IsNullOrEmpty(sUserFieldDataIndex) Then
                                    sExternalId = $"{usersudfsId}_{sUserFieldDataIndex}"
                                End If
                                Dim id As Integer = -1
                                If Not String.IsNullOrEmpty(sExternalId) Then
                                    lSqlParams.Add(sExternalId)
                                Else
                                    lSqlParams.Add(Nothing)
                                End If
                                lSqlParams.Add(iUserId)
                                lSqlParams.Add(sUserFieldDataIndex)
                                lSqlParams.Add(sUDFValue)
                                lSqlParams.Add(UtcNowForDBInsert)
                                lSqlParams.Add(UtcNowForDBInsert)
                                bSuccess = InsertRecord(lColumns, lSqlParams, "users_udfs", g_sConn, 0, conn, trans, sErr, False, id)
                                If Not bSuccess Then
                                    Throw New Exception("Failed to insert user_udfs: " & sErr)

                                End If
                            Next
                        Next
                    Else
                        Throw New Exception("Failed to get user_field_data from users: " & sErr)
                    End If
                Else
                    Throw New Exception("Failed to create users_udfs: " & sErr)

                End If
            Else
                Throw New Exception("Failed to create udfs: " & sErr)

            End If

            ' Reached only when no exception was thrown, so it marks the whole step as
            ' committable.
            bSuccess = True
        Catch ex As Exception
            bSuccess = False
            sErr = ex.Message
        Finally
            ' Commits on success and rolls back on any failure, then disposes the transaction and
            ' closes the connection this method opened.
            If bSuccess AndAlso trans IsNot Nothing Then
                trans.Commit()
            ElseIf trans IsNot Nothing Then
                trans.Rollback()
            End If

            If trans IsNot Nothing Then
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

        Return bSuccess
    End Function

    ''' <summary>
    ''' Brings reader_profiles to the current schema and then sets ocr_read_single_line to 1 on
    ''' every row, in its own transaction.
    ''' </summary>
    Private Function RunMigration230(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean

        Try

            conn = NewDBConnection(g_sConn)
            conn.Open()
            trans = conn.BeginTransaction()

            bSuccess = CreateTableIfNecessary("reader_profiles", sErr, conn, trans)

            If bSuccess Then
                'Update all the reader profiles to have true for ocr_read_single_line
                Dim sSQL As String = "UPDATE reader_profiles SET ocr_read_single_line=1 "
                ' The update's row count is not read, so only an exception from the calls above
                ' makes this step roll back and return False.
                ExecuteNonQuery(sSQL, sErr, conn, trans)
            Else
                Throw New Exception("Failed to create reader_profiles: " & sErr)
            End If

            bSuccess = True
        Catch ex As Exception
            bSuccess = False
            sErr = ex.Message
        Finally
            ' On an exception bSuccess is False and the schema change is rolled back, and the
            ' connection is always disposed.
            If bSuccess AndAlso trans IsNot Nothing Then
                trans.Commit()
            ElseIf trans IsNot Nothing Then
                trans.Rollback()
            End If

            If trans IsNot Nothing Then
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

        Return bSuccess
    End Function

    ''' <summary>
    ''' Copies each reader profile's enable_secondary_validation value into
    ''' enable_form_field_on_entry, matching rows by id. This happens only when the old column is
    ''' still present in the existing table.
    ''' </summary>
    Private Function RunMigration243(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bCreatedTable As Boolean = False

        Try
            conn = NewDBConnection(g_sConn)
            conn.Open()
            trans = conn.BeginTransaction()
            ' The rows are read before CreateTableIfNecessary, so the old column's values are
            ' captured before the schema call can alter the table.
            Dim dt As DataTable = Ralvaria.DatabaseSync.modDatabase.GetDataTableBySQL($"SELECT * FROM reader_profiles", conn, trans, sErr)
            If dt Is Nothing Then
                ' Returning inside Try still runs Finally, and with bCreatedTable False it rolls
                ' back and disposes the connection.
                Return False
            End If

            bCreatedTable = CreateTableIfNecessary("reader_profiles", sErr, conn, trans)

            If bCreatedTable Then

                ' If enable_secondary_validation is absent, no rows are updated, and the step
                ' still commits whatever the schema call did.
                If dt IsNot Nothing AndAlso dt.Columns.Contains("enable_secondary_validation") Then
                    For Each dr As DataRow In dt.Rows
                        Dim lSqlParams As New List(Of DbParameter)
                        lSqlParams.Add(NewDbParameter("enable_form_field_on_entry", DbType.Boolean, dr("enable_secondary_validation")))
                        lSqlParams.Add(NewDbParameter("id", DbType.Int32, dr("id")))
                        Dim sSQL As String = SQL_NOW($"UPDATE reader_profiles SET updated_at=NOW(), enable_form_field_on_entry = @enable_form_field_on_entry WHERE id = @id", conn)
                        Dim iRet As Integer = ExecuteNonQuery(sSQL, lSqlParams, sErr, conn, trans)
                        ' A -1 result marks the step failed but the loop continues. Finally then
                        ' rolls back every update, including those that succeeded.
                        If iRet = -1 Then
                            bCreatedTable = False
                        End If
                    Next
                End If

            End If

        Catch ex As Exception
            bCreatedTable = False
            sErr = ex.Message
        Finally
            If bCreatedTable AndAlso trans IsNot Nothing Then
                trans.Commit()
            ElseIf trans IsNot Nothing Then
                trans.Rollback()
            End If

            If trans IsNot Nothing Then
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

        Return bCreatedTable
    End Function

    ''' <summary>
    ''' Replaces a text_size of -1 with 1 in reader_profiles on the caller's connection and
    ''' transaction. No transaction of its own is opened or committed here.
    ''' </summary>
    Private Function RunMigration260(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = True
        Dim sSQL As String = $"UPDATE reader_profiles SET text_size=1 WHERE text_size=-1"
        ' The statement's result is ignored, and the function returns True in every case.
        ExecuteNonQuery(sSQL, sErr, conn, trans)

        Return bSuccess
    End Function

    ''' <summary>
    ''' Copies legacy data manager settings into datamanager_table_states one key at a time, on the
    ''' caller's connection and transaction. When the old settings are missing or empty it does
    ''' nothing and returns True.
    ''' </summary>
    Private Function RunMigration270(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = True

        ' The date format gives values like 2021-04-09 21:55:21.123, keeping milliseconds.
        Dim sDefaultDateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"

        'We want to take all of the old datamanager table start date and migrate it to a new
        Dim oldPurposes As Hashtable = GetOldDataManagerSetting(conn, trans)
        ' The results of CreateTableIfNecessary and of each save are not read, so this step
        ' returns True even if some keys are not stored.
        If oldPurposes IsNot Nothing AndAlso oldPurposes.Keys.Count > 0 Then
            'We need to migrate the tables to the new table structure, which contains first a table,
            'then column (known as purpose), then a value in the purpose column. We just created
            'a table so save the tables data to it.
            CreateTableIfNecessary("datamanager_table_states", sErr, conn, trans)

            'Save the table names that have a timestamp
            Dim tables() As String = New String() {"last_timestamp", "last_push_users", "last_push_badges", "last_set_inactive", "last_deleted_badge", "last_activity", "last_sync", "last_partial_sync", "last_user_updated", "user_modified_at", "last_changed_sync"}
            ' Keys in this list hold timestamps and are formatted with sDefaultDateFormat before
            ' saving. Keys absent from the old settings are skipped.
            For Each table As String In tables
                If oldPurposes.ContainsKey(table) Then
                    'We need to save the table's timestamp
                    SaveDataManagerTableStatus(table, Format(oldPurposes.Item(table), sDefaultDateFormat), Nothing, conn, trans, sErr)
                End If
            Next

            'Save the table names that have no timestamp
            Dim non_tables() As String = New String() {"last_event", "journal_database_number", "journal_database_port_1", "journal_database_port_2", "last_event_id", "server", "domain", "redundant_server", "redundant_domain", "active_session_keys_array", "last_external", "dm_last_activity", "last_log_id"}
            ' Keys in this list are saved exactly as stored in the old settings, without
            ' formatting.
            For Each table As String In non_tables
                If oldPurposes.ContainsKey(table) Then
                    SaveDataManagerTableStatus(table, oldPurposes.Item(table), Nothing, conn, trans, sErr)
                End If
            Next

        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Splits mustering group zone data into two link tables, all inside one transaction. zone_list
    ''' becomes one muster_sites_monitored_zones row per listed zone, and zone_end_id becomes one
    ''' muster_sites_muster_to_zones row per group.
    ''' </summary>
    Private Function RunMigration278(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = False

        Try

            conn = NewDBConnection(g_sConn)
            conn.Open()
            trans = conn.BeginTransaction()

            bSuccess = CreateTableIfNecessary("muster_sites_monitored_zones", sErr, conn, trans)

            If Not bSuccess Then
                Throw New Exception("Failed to create table muster_sites_monitored_zones")
            End If

            'Now we need to copy zones data from mustering_groups to muster_sites_monitored_zones
            'Zone list looks like (1,2,3) or () though
            Dim dt As DataTable = GetDataTableBySQL("SELECT id, zone_list " &
                                                    "FROM mustering_groups " &
                                                    "WHERE deleted_at IS NULL", conn, trans, sErr)

            ' With no live mustering groups nothing is inserted, but the second table is still
            ' created.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then

                For Each dr As DataRow In dt.Rows
                    'Parse zone_list 
                    Dim zone_ids() As String = NullToString(dr.Item("zone_list"), "").Trim("("c).Trim(")"c).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                    For Each zone_id As String In zone_ids
                        Dim lColumns As New List(Of String)
                        Dim lSqlParams As New List(Of Object)
                        lColumns.Add("muster_site_id")
                        ' The mustering group's id is stored as muster_site_id. Migration 280
                        ' copies mustering_groups into muster_sites keeping those ids, so these
                        ' links stay valid.
                        lSqlParams.Add(NullToInteger(dr.Item("id"), -1))
                        lColumns.Add("zone_id")
                        lSqlParams.Add(zone_id)
                        lColumns.Add("created_at")
                        lSqlParams.Add(UtcNowForDBInsert)
                        lColumns.Add("updated_at")
                        lSqlParams.Add(UtcNowForDBInsert)
                        ' A failed insert throws and rolls the step back.
                        If Not InsertRecord(lColumns, lSqlParams, "muster_sites_monitored_zones", g_sConn, 0, conn, trans, sErr, False, -1) Then
                            Throw New Exception("Failed to insert muster_sites_monitored_zones: " & sErr)
                        End If
                    Next
                Next

            End If

            ' The second table is created only after every monitored-zone insert succeeded, so any
            ' failure in either part rolls back both.
            bSuccess = CreateTableIfNecessary("muster_sites_muster_to_zones", sErr, conn, trans)

            If Not bSuccess Then
                Throw New Exception("Failed to create table muster_sites_muster_to_zones")
            End If

            'Now we need to copy zones data from mustering_groups to muster_sites_muster_to_zones
            dt = GetDataTableBySQL("SELECT id, zone_end_id " &
                                                    "FROM mustering_groups " &
                                                    "WHERE deleted_at IS NULL", conn, trans, sErr)

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    Dim lColumns As New List(Of String)
                    Dim lSqlParams As New List(Of Object)
                    lColumns.Add("muster_site_id")
                    lSqlParams.Add(NullToInteger(dr.Item("id"), -1))
                    lColumns.Add("zone_id")
                    ' A null zone_end_id is stored as -1 rather than skipping the group.
                    lSqlParams.Add(NullToInteger(dr.Item("zone_end_id"), -1))
                    lColumns.Add("created_at")
                    lSqlParams.Add(UtcNowForDBInsert)
                    lColumns.Add("updated_at")
                    lSqlParams.Add(UtcNowForDBInsert)
                    If Not InsertRecord(lColumns, lSqlParams, "muster_sites_muster_to_zones", g_sConn, 0, conn, trans, sErr, False, -1) Then
                        Throw New Exception("Failed to insert muster_sites_muster_to_zones: " & sErr)
                    End If
                Next
            End If

            bSuccess = True
        Catch ex As Exception
            bSuccess = False
            sErr = ex.Message
        Finally
            ' Commit happens only when both tables were created and filled without an exception.
            If bSuccess AndAlso trans IsNot Nothing Then
                trans.Commit()
            ElseIf trans IsNot Nothing Then
                trans.Rollback()
            End If

            If trans IsNot Nothing Then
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

        Return bSuccess
    End Function

    ''' <summary>
    ''' Copies every mustering_groups row into muster_sites, keeping the same ids, and then drops
    ''' mustering_groups in the same transaction.
    ''' </summary>
    Private Function RunMigration280(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = False

        Try

            conn = NewDBConnection(g_sConn)
            conn.Open()
            trans = conn.BeginTransaction()

            bSuccess = CreateTableIfNecessary("muster_sites", sErr, conn, trans)

            If bSuccess Then
                ' SET IDENTITY_INSERT is SQL Server syntax and allows explicit values for the
                ' identity column. This is how ids already stored as muster_site_id by migration
                ' 278 keep matching.
                Dim sSQL As String = "SET IDENTITY_INSERT muster_sites ON"
                ExecuteNonQuery(sSQL, sErr, conn, trans)
                ' bSuccess is reset so the step commits only if the copy below returns something
                ' other than -1.
                bSuccess = False
                sSQL = "INSERT INTO muster_sites(id, external_id, external_data, name, admin_emails, updated_at, deleted_at, created_at) 
                              SELECT id, external_id, external_data, name, admin_emails, updated_at, deleted_at, created_at FROM mustering_groups"
                ' The copy must succeed before the old table is dropped. If it returns -1, the
                ' transaction is rolled back and mustering_groups survives.
                If ExecuteNonQuery(sSQL, sErr, conn, trans) > -1 Then
                    sSQL = "SET IDENTITY_INSERT muster_sites OFF"
                    ' The results of turning identity insert off and of the DROP are not read, so
                    ' only an exception from them causes a rollback.
                    ExecuteNonQuery(sSQL, sErr, conn, trans)
                    sSQL = "DROP TABLE mustering_groups"
                    ExecuteNonQuery(sSQL, sErr, conn, trans)

                    bSuccess = True
                End If
            End If

        Catch ex As Exception
            bSuccess = False
            sErr = ex.Message
        Finally
            If bSuccess AndAlso trans IsNot Nothing Then
                trans.Commit()
            ElseIf trans IsNot Nothing Then
                trans.Rollback()
            End If

            If trans IsNot Nothing Then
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

        Return bSuccess
    End Function

    ''' <summary>
    ''' Installs the SQL Server functions dbo.udf_parseUrl and dbo.udf_SplitVariable, each only when
    ''' sysobjects shows it does not yet exist. Both are created in one transaction, so they are
    ''' committed or rolled back together.
    ''' </summary>
    Private Function RunMigration282(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = True

        Try

            conn = NewDBConnection(g_sConn)
            conn.Open()
            trans = conn.BeginTransaction()

            Dim bNeedsToAddUdfParseUrl As Boolean = False
            Dim bNeedsToAddUdfSplitVariable As Boolean = False
            Dim sSQL As String

            ' object_id returns null for a missing object, so zero rows means the function must be
            ' created.
            Dim dt As DataTable = GetDataTableBySQL($"SELECT * 
            FROM   sysobjects 
            WHERE  id = object_id(N'[udf_parseUrl]')", conn, trans, sErr)
            ' If the lookup itself fails and returns Nothing, the flag stays False, and the
            ' function is skipped without failing the step.
            If dt IsNot Nothing Then
                If dt.Rows.Count = 0 Then
                    bNeedsToAddUdfParseUrl = True
                End If
            End If


            dt = GetDataTableBySQL($"SELECT * 
            FROM   sysobjects 
            WHERE  id = object_id(N'[udf_SplitVariable]')", conn, trans, sErr)
            If dt IsNot Nothing Then
                If dt.Rows.Count = 0 Then
                    bNeedsToAddUdfSplitVariable = True
                End If
            End If

            If bNeedsToAddUdfParseUrl Then
                ' udf_parseUrl returns the value following "Param=" up to the next ampersand, or
                ' NULL when the name is absent. For example, with Data "&user_id=121&door_id=2"
                ' and Param "door_id", the search finds "door_id=" and the value starts just past
                ' it. No ampersand follows, so the length is LEN('&2')-1 = 1 and the result is
                ' "2".
                sSQL = "
--Function to serve the same purpose as ParseURL in code
--Use it like this
--DECLARE @TEST VARCHAR(3000) = '&request=ACCESS&user_id=121&door_id=2&reader_id=22&timestamp=2021-04-09 21:55:21+0000&enter_exit=0&badge_no=9999&message_content=Missing Item on Exit&missing_items=7&raw_badge_data=9999&searched=false&host_name=';
--PRINT dbo.udf_parseUrl(@TEST, 'missing_items');
CREATE FUNCTION dbo.udf_parseUrl(@Data nvarchar(3072), @Param nvarchar(50))
RETURNS nvarchar(3072)
AS
BEGIN 
DECLARE @PatIndex int = PatIndex('%'+@param+'=%', @Data)
if @PatIndex <= 0
	return NULL
DECLARE @ParamIndex int = (select @PatIndex+LEN(@param)+1)
if @ParamIndex = -1
	return NULL

-- @ParamValueSubstring chops off everthing before the first instance of the parameter value
DECLARE @ParamValueSubstring varchar(8000) = SubString(@Data, @ParamIndex, 8000)

DECLARE @AmpIndex int = (SELECT CHARINDEX('&', @ParamValueSubstring))-1
DECLARE @RemainingLength int = (SELECT LEN('&'+ @ParamValueSubstring))-1
DECLARE @valueLength int = -1
DECLARE @returnValue varchar(3072)
-- find first instance of ' ' or & after parameter value
IF @AmpIndex = -1
  SET @valueLength = @RemainingLength
ELSE  
  SET @valueLength = @AmpIndex 

IF(@valueLength = -1) -- check to see if there was '&' following the parameter value
BEGIN
   SET @valueLength = 8000
END

SET @returnValue = Left(@ParamValueSubstring, @valueLength) 
return @returnValue
END
"
                ' A -1 from the CREATE marks failure, which rolls the step back in Finally.
                If ExecuteNonQuery(sSQL, sErr, conn, trans) = -1 Then
                    bSuccess = False
                End If

            End If

            ' The split function is attempted only if creating udf_parseUrl succeeded or was not
            ' needed.
            If bSuccess Then
                If bNeedsToAddUdfSplitVariable Then
                    ' udf_SplitVariable removes single quotes and returns one numbered, trimmed
                    ' row per item. For example, "a; b;c" split on ";" gives rows (1,"a"),
                    ' (2,"b"), (3,"c"). The input "emptynull" gives a single empty-string row, and
                    ' text without the separator gives one row holding all of it.
                    sSQL = "
--This is a function to return a table from a string using the split values.
--it's black magic from here: https://stackoverflow.com/questions/2944511/sql-server-in-clause-with-a-declared-variable
CREATE FUNCTION dbo.udf_SplitVariable
(
    @List varchar(8000),
    @SplitOn varchar(5) = ';'
)

RETURNS @RtnValue TABLE
(
    Id INT IDENTITY(1,1),
    Value VARCHAR(8000)
)

AS
BEGIN

--Account for ticks
SET @List = (REPLACE(@List, '''', ''))

--Account for 'emptynull'
IF LTRIM(RTRIM(@List)) = 'emptynull'
BEGIN
    SET @List = ''
END

--Loop through all of the items in the string and add records for each item
WHILE (CHARINDEX(@SplitOn,@List)>0)
BEGIN

    INSERT INTO @RtnValue (value)
    SELECT Value = LTRIM(RTRIM(SUBSTRING(@List, 1, CHARINDEX(@SplitOn, @List)-1)))  

    SET @List = SUBSTRING(@List, CHARINDEX(@SplitOn,@List) + LEN(@SplitOn), LEN(@List))

END

INSERT INTO @RtnValue (Value)
SELECT Value = LTRIM(RTRIM(@List))

RETURN

END "
                    If ExecuteNonQuery(sSQL, sErr, conn, trans) = -1 Then
                        bSuccess = False
                    End If

                End If
            End If

        Catch ex As Exception
            bSuccess = False
            sErr = ex.Message
        Finally
            ' bSuccess starts True, so when both functions already exist the transaction commits
            ' with no changes.
            If bSuccess AndAlso trans IsNot Nothing Then
                trans.Commit()
            ElseIf trans IsNot Nothing Then
                trans.Rollback()
            End If

            If trans IsNot Nothing Then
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

        Return bSuccess
    End Function

    ''' <summary>
    ''' Performs no database work and always returns True, leaving sErr unchanged.
    ''' </summary>
    Private Function RunMigration283(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = True
        'We made the description field in the logs_meta_automation table NVARCHAR(MAX)
        bSuccess = True

        Return bSuccess
    End Function

#End Region

End Module
