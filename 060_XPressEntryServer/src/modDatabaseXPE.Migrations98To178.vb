' Migration steps for database versions 98 through 178, each returning True or False and passing
' error text back through sErr. Most back-fill columns through SQL, often calling
' CreateTableIfNecessary first so the target table and its columns exist before the UPDATE runs.
' Migrations 98 and 103 open their own connection and transaction from g_sConn and commit only
' when rows changed. Others pass the supplied conn and trans through, or call helper overloads
' that take no connection. Migrations 152, 164 and 165 run no UPDATE and only change the in-memory
' g_Settings object.
Imports System.Data.Common
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.RFID
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports XPressBadge.VM

Partial Module modDatabaseXPE

#Region "Migration Run Methods"


    Private Function RunMigration98(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 98", True)

        Try

            ' conn and trans are ByVal, so replacing them with a new connection from g_sConn
            ' leaves the caller's objects untouched. The Finally block disposes only this method's
            ' own connection.
            conn = NewDBConnection(g_sConn)
            conn.Open()

            ' The schema check and the UPDATE share this one transaction, so a later rollback
            ' covers both.
            trans = conn.BeginTransaction()
            'now write this into the db
            CreateTableIfNecessary("users", sErr, conn, trans)

            ' Only NULL timestamps are filled, so rows that already have a last_seen_timestamp
            ' keep it, and a second run changes nothing.
            Dim sSQL = "UPDATE users SET last_seen_timestamp = current_zone_timestamp WHERE last_seen_timestamp IS NULL"
            ' The commit happens only when at least one row changed. A result of zero or less
            ' leaves the transaction uncommitted, and the Finally block disposes it while the
            ' method still returns True.
            If Ralvaria.DatabaseSync.modDatabase.ExecuteNonQuery(sSQL, sErr, conn, trans) > 0 Then
                trans.Commit()
            End If

        Catch ex As Exception
            ' Rollback runs before Return False, and the Finally block then disposes the
            ' transaction and connection as well.
            If trans IsNot Nothing Then trans.Rollback()
            sErr = ex.Message
            Return False
        Finally
            ' This cleanup runs on both the success and the exception path, and resets the locals
            ' so the check below sees a closed connection.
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

        Return True
    End Function
    Private Function RunMigration103(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 103", True)

        Dim iRecordsModified As Integer = 0
        Try

            conn = NewDBConnection(g_sConn)
            conn.Open()

            trans = conn.BeginTransaction()
            CreateTableIfNecessary("rfid_readers", sErr, conn, trans)

            ' Soft-deleted readers (deleted_at set) are skipped, so they keep whatever
            ' tag_collection_interval_ms they already have.
            Dim dt As DataTable = GetDataTableBySQL("SELECT id, other_settings, rfid_reader_type_id FROM rfid_readers WHERE deleted_at IS NULL", conn, trans, sErr)
            If dt IsNot Nothing Then
                For Each row As DataRow In dt.Rows
                    ' Only reader types 0 and 4 are converted; every other type is left unchanged.
                    If NullToInteger(row("rfid_reader_type_id"), -1) = 0 Or NullToInteger(row("rfid_reader_type_id"), -1) = 4 Then
                        ' Reads the seconds_between_logs entry from the other_settings text,
                        ' yielding an empty string when it is missing.
                        Dim other As String = modRFIDHelpers.GetSettingsFromOtherSetting(NullToString(row("other_settings"), ""), "seconds_between_logs", "")

                        Dim iSeconds As Integer = -1
                        ' Integer.TryParse sets iSeconds to 0 when parsing fails, so a non-numeric
                        ' value ends up as 0 ms rather than the 5000 default. Only an absent or
                        ' empty setting keeps the -1 sentinel.
                        If Not String.IsNullOrEmpty(other) Then Integer.TryParse(other, iSeconds)

                        If NullToInteger(row("rfid_reader_type_id"), -1) = 0 Or NullToInteger(row("rfid_reader_type_id"), -1) = 4 Then
                            ' Converts seconds to milliseconds, for example "3" becomes 3000. A
                            ' missing setting becomes -1000 here and is caught by the check below.
                            iSeconds *= 1000
                        End If

                        ' Any negative result, including the missing-setting case (-1 × 1000),
                        ' falls back to 5000 ms.
                        If iSeconds < 0 Then iSeconds = 5000

                        Dim arrFields As New List(Of String)
                        Dim arrValues As New List(Of Object)
                        Dim iRowsModified As Integer = 0

                        arrFields.Add("tag_collection_interval_ms")
                        arrValues.Add(iSeconds)

                        arrFields.Add("updated_at")
                        arrValues.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert())

                        ' The id comes from NullToInteger, so the WHERE clause holds only a
                        ' number. A NULL id becomes -1 and matches nothing.
                        UpdateRecord(arrFields, arrValues, "rfid_readers", g_sConn, "WHERE id = " & NullToInteger(row("id"), -1), iRowsModified, conn, trans, sErr)
                        ' The per-row counts add up, and the commit below depends on the total
                        ' being above zero.
                        iRecordsModified += iRowsModified

                    End If
                Next
            End If

            If iRecordsModified > 0 Then
                trans.Commit()
            End If

        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            ' Shows the error in a message box before storing it in sErr and rolling back.
            MsgBox(ex.Message)
            sErr = ex.Message
            Return False
        Finally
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

        Return True
    End Function
    Private Function RunMigration108(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean

        ' Stamps zone_updated_at on every soft-deleted user. The supplied conn and trans are not
        ' used, and the empty error argument means any failure text is discarded.
        ExecuteNonQuery("UPDATE users set zone_updated_at=NOW() where deleted_at IS NOT NULL", "")

        Return True
    End Function
    Private Function RunMigration109(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        CreateTableIfNecessary("reader_profiles", "")
        ' Enables both flags on every reader_profiles row, with no filter.
        ExecuteNonQuery("UPDATE reader_profiles set show_search_users =1,  update_lists_on_double_click=1, updated_at=NOW()", "")
        ' Touches updated_at only on visitor rows, meaning is_visitor is neither NULL nor 0.
        ExecuteNonQuery("UPDATE users set updated_at=NOW() WHERE is_visitor IS NOT NULL and is_visitor <> 0", "")

        Return True
    End Function
    Private Function RunMigration115(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bRes As Boolean = True
        SplashAndLogStatus(GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 115", True)
        Try
            ' Only exceptions set bRes to False. The return values of the helper calls are not
            ' checked.
            CreateTableIfNecessary("fingerprints", "")
            ' The correlated subquery sets finger to the text after the first underscore in the
            ' same row's external_id. For example, "1042_7" gives pos 5, so substr from 6 gives
            ' "7". Without an underscore, instr returns 0 and the whole external_id is copied.
            ExecuteNonQuery("UPDATE FINGERPRINTS set  finger=(SELECT  substr(external_id, pos+1)       FROM  (SELECT *,         instr(external_id,'_') AS pos   FROM fingerprints as fp2 where fp2.id=fingerprints.id LIMIT 1) )", "")
        Catch ex As Exception
            bRes = False
            sErr = GetExceptionText(ex, 25)
        End Try

        Return bRes
    End Function
    Private Function RunMigration117(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 117. This updates pictures and can take a while.", True)
        ' Matches only pictures whose tiny column equals this exact blob literal byte for byte. It
        ' clears thumbnails_created on them so the conversion call below picks them up again.
        ExecuteNonQuery("update pictures set updated_at=NOW(), thumbnails_created=0 where tiny = X'FFD8FFE000104A46494600010101006000600000FFDB00430007050506050407060506080707080A110B0A09090A150F100C1118151A19181518171B1E27211B1D251D1718222E222528292B2C2B1A202F332F2A32272A2B2AFFDB0043010708080A090A140B0B142A1C181C2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2A2AFFC00011080032003203012200021101031101FFC4001F0000010501010101010100000000000000000102030405060708090A0BFFC400B5100002010303020403050504040000017D01020300041105122131410613516107227114328191A1082342B1C11552D1F02433627282090A161718191A25262728292A3435363738393A434445464748494A535455565758595A636465666768696A737475767778797A838485868788898A92939495969798999AA2A3A4A5A6A7A8A9AAB2B3B4B5B6B7B8B9BAC2C3C4C5C6C7C8C9CAD2D3D4D5D6D7D8D9DAE1E2E3E4E5E6E7E8E9EAF1F2F3F4F5F6F7F8F9FAFFC4001F0100030101010101010101010000000000000102030405060708090A0BFFC400B51100020102040403040705040400010277000102031104052131061241510761711322328108144291A1B1C109233352F0156272D10A162434E125F11718191A262728292A35363738393A434445464748494A535455565758595A636465666768696A737475767778797A82838485868788898A92939495969798999AA2A3A4A5A6A7A8A9AAB2B3B4B5B6B7B8B9BAC2C3C4C5C6C7C8C9CAD2D3D4D5D6D7D8D9DAE2E3E4E5E6E7E8E9EAF2F3F4F5F6F7F8F9FAFFDA000C03010002110311003F00F9B68A28A0028A28A0028A28A0028A28A0028A28A0028A28A0028A28A0028A28A0028A28A0028A28A0028A28A0028A28A0028A28A0028A28A0028A28A0028A28A00FFFD9'", "")

        ' Thumbnail regeneration runs after the flag reset, with no connection, transaction or
        ' progress objects passed in. Its result is not checked.
        ConvertPicturesToThumbnails("", Nothing, Nothing, Nothing, 50, 200, Nothing)

        Return True
    End Function
    Private Function RunMigration121(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 121. ", True)

        CreateTableIfNecessary("reader_profiles", sErr)

        ' Overwrites these tuning values on every profile row, replacing any site-specific
        ' settings. Only a negative result from ExecuteNonQuery makes this migration return False.
        Return ExecuteNonQuery("update reader_profiles set rfid_download_interval=5, rfid_trend_interval_timeout=4000, rfid_trend_percentage_threshold=75, rfid_evaluation_interval=1830, rfid_trend_threshold_min_scans=50, rfid_smoothing_coefficient=.75, rfid_number_of_null_values_to_average_scans=2, rfid_number_of_trailing_null_values_to_cut=1, rfid_require_activity_from_both_entry_and_exit=1, rfid_debug_rfid=0, image_row_height=65,grid_row_height=25, max_users_on_grid=250, auto_exit_after_not_seen=120, minimum_seconds_between_activities=60", "") >= 0
    End Function
    Private Function RunMigration132(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 132 ", True)

        CreateTableIfNecessary("server_logs", sErr, conn, trans)

        ' Square brackets quote the column name source. Only NULL values become -1.
        ExecuteNonQuery("UPDATE server_logs set [source]=-1 WHERE source IS NULL", sErr, conn, trans)

        Return True
    End Function
    Private Function RunMigration135(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bRes As Boolean = True
        CreateTableIfNecessary("startup_import_tables", sErr)
        ' Replaces NULL with an empty string. bRes never changes, so this always returns True.
        ExecuteNonQuery("UPDATE startup_import_tables set external_id_field='' WHERE external_id_field IS NULL", "")

        Return bRes
    End Function
    Private Function RunMigration136(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        ' Runs without CreateTableIfNecessary, so the column must already exist. The result is
        ' ignored.
        ExecuteNonQuery("update badge_types set uses_default_facility_code=0 where uses_default_facility_code IS NULL", "")
        Return True
    End Function
    Private Function RunMigration152(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bRes As Boolean = True
        ' Reads the six old nc_udf settings in a single query. Settings that have no row leave the
        ' matching g_Settings field as it was.
        Dim dt As DataTable = GetDataTableBySQL("SELECT name, value FROM settings WHERE name IN('nc_udf1', 'nc_udf2', 'nc_udf3', 'nc_udf4', 'nc_udf5', 'nc_udf6')", conn, trans, sErr)
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then
                For Each row As DataRow In dt.Rows
                    If NullToString(row("name"), "") = "nc_udf1" Then
                        ' Each value is trimmed and wrapped as a TextBox-typed field. A NULL value
                        ' becomes an empty label.
                        g_Settings.NCUDF1 = New UDFWithType(NullToString(row("value"), "").Trim(), UDFWithType.UDF_TYPES.TextBox)
                    ElseIf NullToString(row("name"), "") = "nc_udf2" Then
                        g_Settings.NCUDF2 = New UDFWithType(NullToString(row("value"), "").Trim(), UDFWithType.UDF_TYPES.TextBox)
                    ElseIf NullToString(row("name"), "") = "nc_udf3" Then
                        g_Settings.NCUDF3 = New UDFWithType(NullToString(row("value"), "").Trim(), UDFWithType.UDF_TYPES.TextBox)
                    ElseIf NullToString(row("name"), "") = "nc_udf4" Then
                        g_Settings.NCUDF4 = New UDFWithType(NullToString(row("value"), "").Trim(), UDFWithType.UDF_TYPES.TextBox)
                    ElseIf NullToString(row("name"), "") = "nc_udf5" Then
                        g_Settings.NCUDF5 = New UDFWithType(NullToString(row("value"), "").Trim(), UDFWithType.UDF_TYPES.TextBox)
                    ElseIf NullToString(row("name"), "") = "nc_udf6" Then
                        g_Settings.NCUDF6 = New UDFWithType(NullToString(row("value"), "").Trim(), UDFWithType.UDF_TYPES.TextBox)
                    End If
                Next
            End If
        Else
            bRes = False
            ' A failed read (Nothing instead of a table) keeps the underlying error after the
            ' prefix, while the resets below still run.
            sErr = "Failed to get old User defined fields.  Migration Failed: " & sErr
        End If

        'reset these back to empty
        g_Settings.NCUDF7 = New UDFWithType("", UDFWithType.UDF_TYPES.TextBox)
        ' Fields 7 to 10 are cleared whether or not the read succeeded. Only the in-memory
        ' g_Settings changes here, since no SQL writes these values.
        g_Settings.NCUDF8 = New UDFWithType("", UDFWithType.UDF_TYPES.TextBox)
        g_Settings.NCUDF9 = New UDFWithType("", UDFWithType.UDF_TYPES.TextBox)
        g_Settings.NCUDF10 = New UDFWithType("", UDFWithType.UDF_TYPES.TextBox)

        Return bRes
    End Function
    Private Function RunMigration161(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bRes As Boolean = True

        ' The SELECT includes soft-deleted readers and runs before CreateTableIfNecessary, so
        ' collect_all_tag_scans must already exist when it is read.
        Dim dt As DataTable = GetDataTableBySQL("SELECT id, collect_all_tag_scans, rfid_reader_type_id FROM rfid_readers", conn, trans, sErr)
        If dt IsNot Nothing Then
            CreateTableIfNecessary("rfid_readers", sErr, conn, trans)
            For Each row As DataRow In dt.Rows
                ' Reader types 0 and 4 are forced to single-tag mode whatever their
                ' collect_all_tag_scans value is.
                If NullToInteger(row("rfid_reader_type_id"), -1) = 4 Or NullToInteger(row("rfid_reader_type_id"), -1) = 0 Then
                    ExecuteNonQuery("UPDATE rfid_readers SET single_tag_mode=1 WHERE id=" & NullToInteger(row("id"), -1),
                                "")
                Else
                    ' Inverts the old flag: collect_all_tag_scans true gives single_tag_mode 0,
                    ' otherwise 1. IIf returns an Object that concatenates as "0" or "1". These
                    ' updates run outside the supplied transaction.
                    ExecuteNonQuery("UPDATE rfid_readers SET single_tag_mode=" & IIf(NullToBoolean(row("collect_all_tag_scans")), 0, 1) & " WHERE id=" & NullToInteger(row("id"), -1),
                                "")
                End If

            Next
        End If

        Return bRes
    End Function
    Private Function RunMigration164(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        ' Only an unset value of 0 is replaced with 100; any other page size is kept.
        If g_Settings IsNot Nothing AndAlso g_Settings.iPagination = 0 Then g_Settings.iPagination = 100

        Return True
    End Function
    Private Function RunMigration165(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        If g_Settings IsNot Nothing Then
            ' The ElseIf chain maps each old level exactly once (-1→0, 0→1, 1→4, 2→8, 3→16).
            ' Separate If blocks would cascade, for example 0→1→4. Running it a second time would
            ' remap converted values again, such as 1 becoming 4.
            If g_Settings.LogLevelDataManager = -1 Then
                g_Settings.LogLevelDataManager = 0
            ElseIf g_Settings.LogLevelDataManager = 0 Then
                g_Settings.LogLevelDataManager = 1
            ElseIf g_Settings.LogLevelDataManager = 1 Then
                g_Settings.LogLevelDataManager = 4
            ElseIf g_Settings.LogLevelDataManager = 2 Then
                g_Settings.LogLevelDataManager = 8
            ElseIf g_Settings.LogLevelDataManager = 3 Then
                g_Settings.LogLevelDataManager = 16
            End If
        End If

        Return True
    End Function
    Private Function RunMigration169(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bRes As Boolean = True
        Dim sSQL As String = ""

        'Set can_edit, can_view, can_enter_exit, can_login_guard_app for the admin role
        sSQL = "UPDATE roles SET can_edit_records=1,can_view_records=1,can_enter_exit_users=1, can_login_guard_app=1 WHERE is_admin = 1"
        ' Rows where is_admin is NULL match none of these three updates, because NULL = 0 and NULL
        ' = 1 are both not true in SQL.
        ExecuteNonQuery(sSQL, sErr, conn, trans)

        'Set can_view, can_enter_exit, can_login_guard_app for all non-admin roles that were granted the can_edit role
        sSQL = "UPDATE roles SET can_view_records=1,can_enter_exit_users=1, can_login_guard_app=1 WHERE can_edit_records=1 AND is_admin=0"
        ' Runs after the admin update but does not depend on it, since it is limited to
        ' is_admin=0.
        ExecuteNonQuery(sSQL, sErr, conn, trans)

        'Set can_enter_exit, can_login_guard_app for all remaining non-admin roles that were granted the can_view role
        sSQL = "UPDATE roles SET can_enter_exit_users=1, can_login_guard_app=1 WHERE can_view_records=1 AND is_admin=0 AND can_edit_records=0"
        ' Editors are excluded here because the step above already granted them the same two
        ' flags.
        ExecuteNonQuery(sSQL, sErr, conn, trans)

        ' bRes is never changed, and failures surface only through sErr.
        Return bRes
    End Function
    Private Function RunMigration172(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bRes As Boolean = True

        Try
            ' The snapshot is taken before CreateTableIfNecessary, and the copy below relies on
            ' that snapshot's can_login column.
            Dim dt As DataTable = GetDataTableBySQL("SELECT * FROM roles", conn, trans, sErr)

            If dt Is Nothing Then
                Return False
            End If

            bRes = CreateTableIfNecessary("roles", sErr, conn, trans)

            ' When the snapshot has no can_login column, no rows are copied and the method returns
            ' the schema-check result.
            If bRes AndAlso dt IsNot Nothing AndAlso dt.Columns.Contains("can_login") Then
                For Each row As DataRow In dt.Rows
                    Dim params As New List(Of DbParameter)
                    ' Parameters carry the old value and the id, so row data is never concatenated
                    ' into the SQL.
                    params.Add(NewDbParameter("can_login_handheld", DbType.Boolean, row("can_login"), -1))
                    params.Add(NewDbParameter("id", DbType.Int32, row("id"), -1))

                    ' A result of -1 marks the migration as failed, but the loop keeps going, so
                    ' later roles are still copied.
                    If ExecuteNonQuery("UPDATE roles SET updated_at=NOW(), can_login_handheld = @can_login_handheld WHERE id = @id", params, sErr, conn, trans) = -1 Then
                        bRes = False
                    End If
                Next
            End If
        Catch ex As Exception
            sErr = "Failed to run migration 172: " & ex.Message
            bRes = False
        End Try

        If Not bRes Then
            ' Any failure, whether from the read, the schema check or a row update, is written to
            ' the database log as a warning before returning.
            DatabaseLogger.AddToDatabaseLog(sErr, Logging.LOG_TYPE.warning, Logging.LOG_SOURCE.SYSTEM)
        End If

        Return bRes
    End Function
    Private Function RunMigration175(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bRes As Boolean = True
        Dim sSQL As String = ""

        Try
            CreateTableIfNecessary("Roles", sErr, conn, trans)

            ' Each default applies only where the column is NULL or empty (or -1 for
            ' startup_page), so roles that are already configured keep their values.
            sSQL = "UPDATE roles SET startup_page=4 WHERE startup_page = -1 OR startup_page is NULL"
            ExecuteNonQuery(sSQL, sErr, conn, trans)
            sSQL = "UPDATE roles SET enabled_pages='2;0;10;1;5;9;3;80;11;4' WHERE enabled_pages = '' OR enabled_pages is null"
            ExecuteNonQuery(sSQL, sErr, conn, trans)
            sSQL = "UPDATE roles SET activity_columns='company;door_name;timestamp;access_granted;name;reader_name;badge_no;zone_name' WHERE activity_columns = '' OR activity_columns is null"
            ExecuteNonQuery(sSQL, sErr, conn, trans)
        Catch ex As Exception
            bRes = False
            sErr = GetExceptionText(ex, 25)
        End Try

        Return bRes
    End Function
    Private Function RunMigration178(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bRes As Boolean = True
        Dim sSQL As String = ""

        sSQL = "UPDATE roles SET can_set_badge_status=1 WHERE is_admin = 1 OR can_edit_records = 1"
        ' Grants badge-status rights to admins and editors only. The statement runs through the
        ' helper overload that takes no connection, and its result is ignored.
        ExecuteNonQuery(sSQL, "")

        Return bRes
    End Function
#End Region
End Module
