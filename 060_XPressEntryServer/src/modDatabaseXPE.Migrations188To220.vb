' Schema and data migrations 188 through 220 for the XPressEntry database, each run as one
' RunMigrationNNN function that takes the caller's connection, transaction and error string and
' returns True on success. Most steps first call CreateTableIfNecessary so the table they touch
' exists, then branch on g_iConnType because SQLite and SQL Server need different SQL. The data
' manager mapping is kept in the settings table as a Base64-serialized Hashtable, and
' GetOldDataManagerSetting and SetOldDataManagerSetting read and write it for migrations 193 and
' 210. Migration 214 differs from the rest: it opens its own connection and transaction, and
' commits or rolls them back itself.
Imports DataManagerBase
Imports System.Data.Common
Imports System.Data.SQLite
Imports Ralvaria.DatabaseSync
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.RFID
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports XpressEntryDatabaseMigrationTool
Imports XPressEntry

Partial Module modDatabaseXPE

    ''' <summary>
    ''' Rebuilds g_Settings from the current connection string so that later code reads the migrated
    ''' settings.
    ''' </summary>
    Private Function RunMigration188(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean

        SplashAndLogStatus(GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 188")
        Dim bRes As Boolean = True
        Try
            bRes = CreateTableIfNecessary("settings", sErr, conn, trans)
            g_Settings = New cProgramSettings(New cDb(g_sConn, cDb.GetDbConnNameType(g_iConnType)))
            If g_Settings IsNot Nothing Then
                'If we have the email quota enabled with incorrect values no if < 10000 should be MILLISECONDS
                If g_Settings.SendEmailIfNotSeen > 10000 Then
                    g_Settings.MaxTimeToHoldEmail = g_Settings.MaxTimeToHoldEmail / 1000
                    g_Settings.SendEmailIfNotSeen = g_Settings.SendEmailIfNotSeen / 1000
                End If
            End If
        Catch ex As Exception
            ' Any exception turns into a False result, with the exception text in sErr for the
            ' caller.
            bRes = False
            sErr = GetExceptionText(ex)
        End Try

        Return bRes
    End Function
    ''' <summary>
    ''' For the IS_ITS data manager type only, rewrites the stored mapping so that insert templates
    ''' use the %FACILITY_CODE% token where they had %EXTERNAL_DATA%.
    ''' </summary>
    Private Function RunMigration193(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean

        SplashAndLogStatus(GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 193")
        Dim bRes As Boolean = True
        Try
            ' The returned bRes comes from this call unless an exception occurs later. The mapping
            ' update below runs whatever this result is.
            bRes = CreateTableIfNecessary("settings", sErr, conn, trans)
            g_Settings = New cProgramSettings(New cDb(g_sConn, cDb.GetDbConnNameType(g_iConnType)))
            ' The type is read through the caller's transaction, so a value written earlier in the
            ' same transaction is visible here.
            Dim dmType As DATAMANAGER_TYPE = LoadDMTypeFromSetting(conn, trans)
            If g_Settings IsNot Nothing AndAlso dmType = DATAMANAGER_TYPE.IS_ITS Then
                'Get the existing datamanager mapping
                Dim ht As Hashtable = GetOldDataManagerSetting(conn, trans)
                ' With an empty or missing mapping there is nothing to rewrite, and the settings
                ' row is not touched.
                If ht IsNot Nothing AndAlso ht.Count > 0 Then
                    'Find the field containing %EXTERNAL_DATA% and replace it with %FACILITY_CODE%
                    If ht.ContainsKey("BadgeFieldToInsert") Then
                        Dim bfi As String = ht("BadgeFieldToInsert").ToString
                        ' String.Replace changes every occurrence of the token, so a template
                        ' containing it twice gets both occurrences replaced.
                        bfi = bfi.Replace("%EXTERNAL_DATA%", "%FACILITY_CODE%")
                        ht("BadgeFieldToInsert") = bfi
                    End If
                    If ht.ContainsKey("CustomerCodeToInsert") Then
                        Dim cc As String = ht("CustomerCodeToInsert").ToString
                        cc = cc.Replace("%EXTERNAL_DATA%", "%FACILITY_CODE%")
                        ht("CustomerCodeToInsert") = cc
                    End If
                    'add the mapping
                    SetOldDataManagerSetting(ht, conn, trans, sErr)

                End If

            End If

        Catch ex As Exception
            bRes = False
            sErr = GetExceptionText(ex)
        End Try


        Return bRes
    End Function
    ''' <summary>
    ''' On SQLite only, drops the badge_activity_collater view. The result is always True and any
    ''' execution error is not reported back.
    ''' </summary>
    Private Function RunMigration195(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean

        SplashAndLogStatus(GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 195")

        If g_iConnType = DB_TYPES.SQLITE Then
            Dim sSQL As String = "DROP VIEW IF EXISTS badge_activity_collater"
            Dim sResult As String = ""
            ExecuteNonQuery(sSQL, sResult)
        End If


        Return True
    End Function
    Private Function RunMigration198(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean

        SplashAndLogStatus(GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 198")
        Dim bRes As Boolean = True
        Try

            ' SQLite accepts IF EXISTS, so a database without the table does not raise an error.
            If g_iConnType = DB_TYPES.SQLITE Then
                Dim sSQL As String = "DROP TABLE IF EXISTS rooms"
                ExecuteNonQuery(sSQL, sErr, conn, trans)

            Else
                'for sql server, check if the rooms table exists and drop it if it does
                If GetDataRowsBySQL(String.Format("SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = N'{0}'", "rooms"), conn, trans, sErr).Count > 0 Then
                    Dim sSQL As String = "DROP TABLE rooms"
                    ' A negative return from ExecuteNonQuery is treated as failure here and in the
                    ' migrations below.
                    If ExecuteNonQuery(sSQL, sErr, conn, trans) < 0 Then
                        bRes = False
                    End If
                End If
            End If
        Catch ex As Exception
            bRes = False
            sErr = GetExceptionText(ex)
        End Try

        Return bRes
    End Function
    Private Function RunMigration205(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean

        SplashAndLogStatus(GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 205")
        Dim bRes As Boolean = True

        Try
            If g_iConnType = DB_TYPES.SQLSERVER Then
                ' Checks sys.objects for any function kind with this name, so running the
                ' migration again skips the CREATE.
                Dim sSQL As String = "SELECT * From sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[udf-Range-Date]') AND type IN ( N'FN', N'IF', N'TF', N'FS', N'FT' )"
                Dim dt As DataTable = modDatabase.GetDataTableBySQL(sSQL, conn, trans, sErr)
                If dt IsNot Nothing AndAlso dt.Rows.Count = 0 Then
                    ' cte0 counts the steps as 1 + DateDiff/@Incr using integer division. cte1 has
                    ' 10 rows, and the 8-way cross join in cte2 can give up to 10^8 numbers, cut
                    ' down by TOP to that count. cte3 adds N*@Incr units of @Part to @R1, and the
                    ' WHERE removes dates past @R2. For example, Jan 1 to Jan 10 with 'DD' and 3
                    ' gives M = 1 + 9/3 = 4, dates Jan 1, 4, 7, 10 and 13, and Jan 13 is removed,
                    ' so RetSeq runs 1 to 4.
                    Dim sDDL As String = "CREATE Function [dbo].[udf-Range-Date] (@R1 datetime,@R2 datetime,@Part varchar(10),@Incr int) Returns Table Return (     with cte0(M) " & _
                                         "  As (Select 1+Case @Part When 'YY' then DateDiff(YY,@R1,@R2)/@Incr " & _
                                         "When 'QQ' then DateDiff(QQ,@R1,@R2)/@Incr When 'MM' then DateDiff(MM,@R1,@R2)/@Incr When 'WK' then DateDiff(WK,@R1,@R2)/@Incr When 'DD' then DateDiff(DD,@R1,@R2)/@Incr When 'HH' then DateDiff(HH,@R1,@R2)/@Incr When 'MI' then DateDiff(MI,@R1,@R2)/@Incr When 'SS' then DateDiff(SS,@R1,@R2)/@Incr End), " & _
                                         "         cte1(N)   As (Select 1 From (Values(1),(1),(1),(1),(1),(1),(1),(1),(1),(1)) N(N)), " & _
                                         "         cte2(N)   As (Select Top (Select M from cte0) Row_Number() over (Order By (Select NULL)) From cte1 a, cte1 b, cte1 c, cte1 d, cte1 e, cte1 f, cte1 g, cte1 h ), " & _
                                         "         cte3(N, D) As (Select 0,@R1 Union All Select N,Case @Part When 'YY' then DateAdd(YY, N*@Incr, @R1) When 'QQ' then DateAdd(QQ, N*@Incr, @R1) When 'MM' then DateAdd(MM, N*@Incr, @R1) When 'WK' then DateAdd(WK, N*@Incr, @R1) When 'DD' then DateAdd(DD, N*@Incr, @R1) When 'HH' then DateAdd(HH, N*@Incr, @R1) When 'MI' then DateAdd(MI, N*@Incr, @R1) When 'SS' then DateAdd(SS, N*@Incr, @R1) End From cte2 ) " & vbCrLf & _
                                         "    Select RetSeq = N + 1 " & _
                                         "          ,RetVal = D " & _
                                         "      From cte3, cte0 " & _
                                         "     Where D <=@R2 ); "
                    If ExecuteNonQuery(sDDL, sErr, conn, trans) < 0 Then
                        bRes = False
                    End If
                End If
            End If

        Catch ex As Exception
            bRes = False
            sErr = GetExceptionText(ex)
        End Try
        Return bRes
    End Function
    ''' <summary>
    ''' Creates badge_invalid_statuses and fills it with one row for each distinct non-empty value
    ''' of badges.invalid.
    ''' </summary>
    Private Function RunMigration206(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean

        SplashAndLogStatus(GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 206")

        Dim bRes As Boolean = True
        Dim dt As DataTable
        Try
            bRes = CreateTableIfNecessary("badge_invalid_statuses", sErr, conn, trans)
            If bRes Then
                'General method to populate any empty data we have


                'For badge_invalid_statuses, it will come from unique values in the invalid field of the badges table
                dt = modDatabase.GetDataTableBySQL("SELECT DISTINCT invalid from badges WHERE invalid <> ''", conn, trans, sErr)
                If dt IsNot Nothing Then
                    For Each dr As DataRow In dt.Rows
                        Dim sSQL As String = ""
                        Dim params As New List(Of DbParameter)
                        ' The value is passed as a parameter, so status text with quotes needs no
                        ' escaping.
                        params.Add(NewDbParameter("name", DbType.String, dr("invalid")))
                        If g_iConnType = DB_TYPES.SQLSERVER Then
                            sSQL = "INSERT INTO badge_invalid_statuses (name,created_at,updated_at) VALUES(@name,GETUTCDATE(),GETUTCDATE());"
                        ElseIf g_iConnType = DB_TYPES.SQLITE Then
                            sSQL = "INSERT INTO badge_invalid_statuses (name,created_at,updated_at) VALUES(@name,NOW(),NOW());"
                        End If
                        ' The insert's return value is not checked, so bRes shows only table
                        ' creation and exceptions.
                        modDatabase.ExecuteNonQuery(sSQL, params, sErr, conn, trans)
                    Next
                End If

            End If

        Catch ex As Exception
            bRes = False
            sErr = GetExceptionText(ex)
        End Try
        Return bRes
    End Function
    ''' <summary>
    ''' On SQLite only, drops the id_works_badges view. This call passes the connection but not the
    ''' transaction.
    ''' </summary>
    Private Function RunMigration207(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean

        SplashAndLogStatus(GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 207")

        Dim bRes As Boolean = True

        If g_iConnType = DB_TYPES.SQLITE Then
            Try
                Dim sSQL As String = "DROP VIEW IF EXISTS id_works_badges"
                If modDatabase.ExecuteNonQuery(sSQL, sErr, conn) < 0 Then
                    bRes = False
                End If
            Catch ex As Exception
                bRes = False
                sErr = GetExceptionText(ex)
            End Try

        End If
        Return bRes
    End Function
    ''' <summary>
    ''' Sets every reader's timezone_info to the Id of the local time zone of the machine running
    ''' the server.
    ''' </summary>
    Private Function RunMigration209(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 209")
        Try

            CreateTableIfNecessary("readers", sErr, conn, trans)
            ' There is no WHERE clause, so every reader row gets the same time zone Id.
            Dim sSQL As String = "UPDATE readers set timezone_info='" & TimeZoneInfo.Local.Id & "'"
            modDatabase.ExecuteNonQuery(sSQL, "")

        Catch ex As Exception
            ' Errors are logged and not passed back, so this migration always returns True.
            DatabaseLogger.AddToDatabaseLog("Error in RunMigration209:" & GetExceptionText(ex))
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Reads data_manager_type from settings and returns it as an enum. A missing or non-numeric
    ''' value gives 0, because TryParse sets retVal to 0 when it fails.
    ''' </summary>
    Private Function LoadDMTypeFromSetting(conn As DbConnection, trans As DbTransaction) As DATAMANAGER_TYPE
        Dim retVal As Integer = 0
        Dim sVal As String = GetFieldFromField("data_manager_type", "settings", "value", False, conn, trans, , "")
        If Not String.IsNullOrEmpty(sVal) Then
            Integer.TryParse(sVal, retVal)
        End If
        Return retVal
    End Function
    ''' <summary>
    ''' Returns an empty Hashtable rather than Nothing when no mapping is stored, so callers can
    ''' check Count directly.
    ''' </summary>
    Private Function GetOldDataManagerSetting(conn As DbConnection, trans As DbTransaction) As Hashtable
        Dim retHash As New Hashtable
        Dim strMapping As String = GetFieldFromField("data_manager_mapping", "settings", "value", "", conn, trans, , "")
        If Not String.IsNullOrEmpty(strMapping) Then
            retHash = DeSerializeDataFromB64(strMapping)
        End If
        Return retHash
    End Function
    ''' <summary>
    ''' Serializes the Hashtable to Base64 and writes it over the data_manager_mapping settings row.
    ''' Being an UPDATE, it changes nothing if that row does not exist.
    ''' </summary>
    Private Sub SetOldDataManagerSetting(ht As Hashtable, conn As DbConnection, trans As DbTransaction, ByRef sErr As String)
        Dim sData As String = SerializeDatatoB64(ht)
        Dim params As New List(Of DbParameter)
        params.Add(NewDbParameter("name", DbType.String, "data_manager_mapping"))
        params.Add(NewDbParameter("value", DbType.String, sData))
        Dim sSQL As String = "UPDATE settings set value=@value where name=@name"
        modDatabase.ExecuteNonQuery(sSQL, params, sErr, conn, trans)
    End Sub
    '================NOTE=================
    'IF WE EVER NEED TO EDIT VERSION 212 YOU MUST CHANGE THE XPRESSENTRY THAT IMPLEMENTS AN INTERFACE TO CONTROL IT
    '=======================================
    Private Function RunMigration210(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 210")
        'There are several settings used by data manager jobs that need to be moved into the data manager mapping, so let's move those now

        Dim htDMMapping As Hashtable = GetOldDataManagerSetting(conn, trans)
        ' An empty mapping means no data manager is configured, and the old settings are not
        ' copied.
        If htDMMapping.Keys.Count > 0 Then 'only go on if we have values
            ' The frequency values are trimmed strings, with an empty string when the setting is
            ' absent.
            htDMMapping("dm_full_sync_frequency") = NullToString(LoadSetting("data_manager_update_frequency", ""), "").Trim
            htDMMapping("dm_partial_sync_frequency") = NullToString(LoadSetting("data_manager_partial_update_frequency", ""), "").Trim
            htDMMapping("dm_occupancy_sync_frequency") = NullToString(LoadSetting("data_manager_occupancy_update_frequency", ""), "").Trim
            htDMMapping("dm_activity_sync_frequency") = NullToString(LoadSetting("data_manager_activity_update_frequency", ""), "").Trim
            ' The boolean and integer entries fall back to the same defaults given to LoadSetting:
            ' True, False and -1.
            htDMMapping("dm_watch_tables") = NullToBoolean(LoadSetting("data_manager_watch_tables", True), True)
            htDMMapping("dm_no_synchronous_syncs") = NullToBoolean(LoadSetting("no_synchronous_syncs", False), False)
            htDMMapping("dm_default_role") = NullToInteger(LoadSetting("dm_default_role", -1), -1)
            SetOldDataManagerSetting(htDMMapping, conn, trans, sErr)
        End If


        Return True
    End Function
    ''' <summary>
    ''' Moves the per-role UI settings into a new client_settings table and links each role to its
    ''' copy through client_settings_id.
    ''' </summary>
    Private Function RunMigration214(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = False
        SplashAndLogStatus(GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 214")
        Try
            ' The caller's conn and trans are replaced by a new connection, so this work commits
            ' or rolls back on its own. The caller's objects are not affected because they were
            ' passed ByVal.
            conn = Nothing
            trans = Nothing
            conn = NewDBConnection(g_sConn)
            conn.Open()
            trans = conn.BeginTransaction
            'create the client_settings table if necessary
            bSuccess = CreateTableIfNecessary("client_settings", sErr, conn, trans)
            'roles table too.
            bSuccess = CreateTableIfNecessary("roles", sErr, conn, trans)


            'This SQL is slightly more complicated than a simple "INSERT INTO... SELECT FROM ..." due to ID columns being stripped out on insert. In postgres we would integrate them into the query. With MySQL and SQLServer this is not configurable, so we try to fix the id's after the insert statement
            Dim sClearClientSettings = "delete from client_settings"
            ' Clearing client_settings first means a rerun copies the roles again instead of
            ' adding duplicate rows. This result also replaces the two CreateTableIfNecessary
            ' results above.
            bSuccess = ExecuteNonQuery(sClearClientSettings, sErr, conn, trans) >= 0
            If bSuccess Then
                ' Only roles with a null deleted_at are copied. The database assigns new ids, and
                ' the names are what link the rows in the UPDATE below.
                Dim sSQL = "INSERT INTO client_settings (name,startup_page,activity_columns,enabled_pages,layout_locked,enabled_reports,created_at,updated_at) SELECT name,startup_page,activity_columns,enabled_pages,layout_locked,enabled_reports,NOW(),NOW() FROM roles where deleted_at IS NULL"
                bSuccess = ExecuteNonQuery(sSQL, sErr, conn, trans) >= 0
            End If

            If bSuccess Then
                'We are going to add the DELETED_AT columns in here, in the case of the Roles table. This is because the ID's in the table roles will be longer persistent, and will be moved into client settings
                'This requires a rebuild of the table, so while we are here, add the additional field
                bSuccess = CreateTableIfNecessary("roles", sErr, conn, trans)
            End If

            If bSuccess Then


                ' Each active role gets the id of the client_settings row with the same name. This
                ' relies on names matching exactly between the two tables.
                Dim sSQL As String = "UPDATE roles set client_settings_id=(select id from client_settings where client_settings.name=roles.name) where roles.deleted_at is null"
                bSuccess = ExecuteNonQuery(sSQL, sErr, conn, trans) >= 0


            End If


        Catch ex As Exception
            bSuccess = False
            sErr = GetExceptionText(ex)
        Finally
            ' The commit happens only if every step reported success. Any failure or exception
            ' rolls back the deletion, copy and link together.
            If bSuccess AndAlso trans IsNot Nothing Then
                trans.Commit()
            ElseIf trans IsNot Nothing Then
                trans.Rollback()
            End If

            If trans IsNot Nothing Then
                trans.Dispose()
                trans = Nothing
            End If
            ' The connection opened above is always closed and disposed here, whether the
            ' migration succeeded or not.
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        Return bSuccess
    End Function
    ''' <summary>
    ''' Makes sure the readers table exists and sets daylight_savings to 1 on every row.
    ''' </summary>
    Private Function RunMigration220(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean

        SplashAndLogStatus(GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 220")
        Dim bRes As Boolean = False
        ' Neither call passes conn or trans, so this runs on the default connection outside the
        ' caller's transaction.
        bRes = CreateTableIfNecessary("readers", sErr)
        If bRes Then
            Dim sSQL = "UPDATE readers set daylight_savings=1"
            bRes = ExecuteNonQuery(sSQL, sErr) >= 0
        End If
        Return bRes
    End Function

End Module
