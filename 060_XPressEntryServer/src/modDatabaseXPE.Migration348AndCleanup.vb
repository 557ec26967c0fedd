' Provides one-off database maintenance routines and the helpers they use. RunMigration348
' rewrites the stored summary SQL. SaveDataManagerTableStatus upserts a status value.
' RunMigrationConvertBooleanToNotNull fills NULL booleans with 0, and CleanUpInvalidDateTimes
' strips trailing 'Z' from known date columns. ConvertPicturesToThumbnails builds thumbnail and
' tiny images for pictures that lack them. Most routines follow one pattern: open a connection
' from modDatabase.g_sConn, run every statement in one transaction, and in Finally commit or roll
' back, then close and dispose. Errors are reported through sErr, a log callback or the
' application log instead of being rethrown.
Imports System.Data.Common
Imports System.Data
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports DataManagerBase
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports XPressEntryAPIServiceInterface
Imports XPressEntryForms

Partial Module modDatabaseXPE

    ''' <summary>
    ''' Opens its own connection and transaction and assigns them over the conn and trans arguments,
    ''' so the migration commits or rolls back independently of the caller. Each non-blank query_sql
    ''' row is rewritten and updated in turn. The first failed update stops the loop, and the whole
    ''' transaction is then rolled back.
    ''' </summary>
    Private Function RunMigration348(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bRet As Boolean = True

        Try

            conn = modDatabase.NewDBConnection(modDatabase.g_sConn, CType(-1, modDatabase.DB_TYPES))
            conn.Open()

            trans = conn.BeginTransaction

            Dim dt As DataTable = modDatabase.GetDataTableBySQL("SELECT * FROM map_view_summaries", conn, trans, sErr)

            If dt IsNot Nothing Then
                For Each r As DataRow In dt.Rows
                    ' A NULL id becomes -1, so the UPDATE for that row matches nothing but still
                    ' counts as success.
                    Dim id As Integer = modGeneral.NullToInteger(r("id"), -1)
                    Dim originalSql As String = modGeneral.NullToString(r("query_sql"), "")

                    Dim paramList As List(Of DbParameter) = New List(Of DbParameter)

                    If Not String.IsNullOrWhiteSpace(originalSql) Then
                        Dim original = originalSql
                        'Fix queries
                        'COUNT(DISTINCT(users.id)) -> users.id
                        'COUNT(users.id) -> users.id
                        Dim countDistinctRegex As String = "COUNT\(DISTINCT\(([^)]+)\)\)"
                        ' The DISTINCT pattern must run first. Given COUNT(DISTINCT(users.id)),
                        ' the plain pattern's [^)]+ stops at the first ')' and yields
                        ' DISTINCT(users.id)) with a stray parenthesis. The distinct pass turns it
                        ' into users.id, after which the plain pass no longer matches.
                        Dim countRegex As String = "COUNT\(([^)]+)\)"

                        originalSql = Regex.Replace(originalSql, countDistinctRegex, "$1", RegexOptions.IgnoreCase)
                        originalSql = Regex.Replace(originalSql, countRegex, "$1", RegexOptions.IgnoreCase)

                        paramList.Add(modDatabase.NewDbParameter("query_sql", DbType.String, originalSql, modDatabase.g_iConnType))
                        paramList.Add(modDatabase.NewDbParameter("id", DbType.Int32, id, modDatabase.g_iConnType))
                        Dim updateSql = "UPDATE map_view_summaries set query_sql=@query_sql, updated_at=NOW() where id=@id"
                        ' ExecuteNonQuery returns a negative value on failure, so zero affected
                        ' rows still counts as success here.
                        bRet = modDatabase.ExecuteNonQuery(updateSql, paramList, sErr, conn, trans) > -1
                        If bRet Then
                            modDatabaseSplashLogCallback.Invoke($"Updated Summary {id}: {vbCrLf}Original:{original}{vbCrLf}Updated:{originalSql}", False)
                        Else
                            modDatabaseSplashLogCallback.Invoke($"Update Summary Failed {id}: {vbCrLf}Original:{original}{vbCrLf}Updated:{originalSql}", False)
                            Exit For
                        End If
                    End If

                Next
            End If
        Catch ex As Exception
            bRet = False
            sErr = ex.Message
        Finally
            ' Commit or rollback is decided by bRet, so a caught exception or a failed update
            ' undoes every summary already rewritten in this run.
            If trans IsNot Nothing Then
                If bRet Then
                    trans.Commit()
                Else
                    trans.Rollback()
                End If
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
        ' The end marker is logged whether the migration succeeded or not.
        modDatabaseSplashLogCallback.Invoke($"----------------- END MIGRATION 348 ----------------", False)
        Return bRet
    End Function

    ''' <summary>
    ''' Upserts a name/value pair scoped to a data-manager GUID. It runs on the caller's connection
    ''' and transaction and leaves committing to the caller.
    ''' </summary>
    Public Function SaveDataManagerTableStatus(ByVal sKey As String, ByVal sValue As String, DMGUid As Guid, ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bRet As Boolean = True

        Dim paramList As List(Of DbParameter) = New List(Of DbParameter)

        paramList.Add(modDatabase.NewDbParameter("name", DbType.String, sKey, modDatabase.g_iConnType))
        paramList.Add(modDatabase.NewDbParameter("value", DbType.String, sValue, modDatabase.g_iConnType))
        paramList.Add(modDatabase.NewDbParameter("dm_guid", DbType.Guid, DMGUid, modDatabase.g_iConnType))

        Dim sql = "UPDATE datamanager_table_states SET value=@value where name=@name and dm_guid=@dm_guid"
        Dim lRetVal As Long = modDatabase.ExecuteNonQuery(sql, paramList, sErr, conn, trans)
        ' Zero rows updated means no matching row exists, so an insert follows. A failed update
        ' (negative result) also falls through to the insert. Only a failed insert makes the
        ' function return False, and sErr then holds the last error.
        If lRetVal <= 0 Then
            Dim paramListInsert As List(Of DbParameter) = New List(Of DbParameter)
            paramListInsert.Add(modDatabase.NewDbParameter("name", DbType.String, sKey, modDatabase.g_iConnType))
            paramListInsert.Add(modDatabase.NewDbParameter("value", DbType.String, sValue, modDatabase.g_iConnType))
            paramListInsert.Add(modDatabase.NewDbParameter("dm_guid", DbType.Guid, DMGUid, modDatabase.g_iConnType))
            sql = "INSERT INTO datamanager_table_states (name, value,dm_guid) VALUES (@name,@value,@dm_guid)"
            lRetVal = modDatabase.ExecuteNonQuery(sql, paramListInsert, sErr, conn, trans)
            If lRetVal < 0 Then
                bRet = False
            End If
        End If

        Return bRet
    End Function

    Private Function MigrationXXX() As Boolean
        Return False
    End Function


    ''' <summary>
    ''' Drops the default constraint on one column by looking it up in the SQL Server catalog views
    ''' (sys.default_constraints, sys.columns). If no constraint is found, the function returns True
    ''' without doing anything.
    ''' </summary>
    Private Function RemoveColumnConstraints(sTable As String, sCol As String, ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bRet As Boolean = True
        Dim sSQL As String

        ' Single quotes are doubled because table and column are embedded as string literals
        ' inside OBJECT_ID and the name comparison.
        sSQL = "SELECT name FROM SYS.default_constraints
                               WHERE parent_object_id = OBJECT_ID('" & Replace(sTable, "'", "''") & "')
                               AND parent_column_id=(SELECT column_id FROM sys.columns 
                               WHERE name = N'" & Replace(sCol, "'", "''") & "' AND object_id=OBJECT_ID(N'" & Replace(sTable, "'", "''") & "'))"
        Dim dt As DataTable = modDatabase.GetDataTableBySQL(sSQL, conn, trans, sErr)
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then
                ' Only the first row is used; a column carries at most one default constraint.
                Dim sConstraint As String = modGeneral.NullToString(dt.Rows(0).Item("name"), "")
                If sConstraint <> "" Then
                    ' Here the table and constraint names are concatenated as identifiers, without
                    ' quote doubling.
                    sSQL = "ALTER TABLE " & sTable & " DROP CONSTRAINT " & sConstraint
                    If modDatabase.ExecuteNonQuery(sSQL, sErr, conn, trans) <= -1 Then
                        bRet = False
                    End If
                End If
            End If
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Maps a previous data-manager type and UDF number to an external field name, returning ""
    ''' when there is no mapping. For example, GENERIC_SQL_USERINFO with 3 gives "UserInfo3" for any
    ''' number, while GENERIC_SQL_MEMO with 6 gives "" because only 1 to 5 are mapped.
    ''' </summary>
    Private Function GetExternalNameFromUDF(iPreviousDMType As DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE, iUDFNumber As Integer) As String
        Dim sRet As String = ""
        Select Case iPreviousDMType
            Case DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE.GENERIC_SQL_STAR
                If iUDFNumber = 1 Then
                    sRet = "department"
                End If
            Case DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE.INNOMETRIKS
                If iUDFNumber = 5 Then
                    sRet = "InnometriksFieldToMap"
                End If
            Case DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE.GENERIC_SQL_USERINFO
                sRet = "UserInfo" & iUDFNumber
            Case DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE.GENERIC_SQL_MEMO
                If iUDFNumber <= 5 Then
                    sRet = "Memo" & iUDFNumber
                End If
            Case DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE.PASSCHECK
                If iUDFNumber = 10 Then
                    sRet = "allowed"
                End If
            Case DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE.GENERIC_SQL_MDB
                If iUDFNumber = 4 Then
                    sRet = "WatchListField"
                End If
            Case DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE.AZURE_ENTRA
                If iUDFNumber <= 5 Then
                    sRet = "UDF" & iUDFNumber
                End If
            Case Else
                'Not supported
        End Select

        Return sRet
    End Function

    ''' <summary>
    ''' Sets every NULL in BOOLEAN-typed columns to 0 across all tables known to
    ''' g_htTableCreateStatements. It returns False when the settings table has no schema, when the
    ''' column list of any table cannot be read, or when an update fails.
    ''' </summary>
    Private Function RunMigrationConvertBooleanToNotNull(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bRet As Boolean = True

        Try
            If modDatabase.GetTableSchema("settings", conn) = "" Then 'tables are not already there
                Return False
            End If

            For Each sTable As String In modDatabase.g_htTableCreateStatements.Keys
                'Get fields of a table
                Dim rows As DataRowCollection = modDatabase.GetDataRowsBySQL("PRAGMA table_info(" & sTable & ");", conn, trans, sErr, -1)
                If rows Is Nothing Then
                    Return False
                End If
                'Set empty boolean columns to 0
                For Each row As DataRow In rows
                    Dim sColumn As String = modGeneral.NullToString(row.Item("name"), "")
                    Dim sType As String = modGeneral.NullToString(row.Item("type"), "")
                    ' The test is a case-sensitive prefix check, so a declared type such as
                    ' "BOOLEAN NOT NULL" matches but "boolean" would not.
                    If sType.StartsWith("BOOLEAN") Then
                        Dim sSQL As String = "UPDATE " & sTable & " SET " & sColumn & "=0 WHERE " & sColumn & " IS NULL "
                        ' A failing column ends the migration with False and its error in sErr.
                        If modDatabase.ExecuteNonQuery(sSQL, sErr, conn) < 0 Then
                            Return False
                        End If
                    End If
                Next
            Next

        Catch ex As Exception
            bRet = False
            sErr = modGeneral.GetExceptionText(ex, 25)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Builds two fragments for one column. It appends a WHERE test to sCountWhere and returns a
    ''' SET assignment. For updated_at it appends "(substr(updated_at,length(updated_at) , 1) = 'Z')
    ''' OR " and returns "updated_at=rtrim(updated_at,'Z'),". Callers must trim the trailing comma
    ''' and the trailing " OR ".
    ''' </summary>
    Private Function ClearTimeZone(sfield As String, ByRef sCountWhere As String) As String
        sCountWhere &= "(substr(" & sfield & ",length(" & sfield & ") , 1) = 'Z') OR "
        Return sfield & "=rtrim(" & sfield & ",'Z'),"
    End Function
    ''' <summary>
    ''' Walks every known table and, for each listed date column that exists, removes trailing 'Z'
    ''' characters in a single UPDATE per table. rtrim removes every trailing Z, so "12:00:00Z"
    ''' becomes "12:00:00". Values without a Z are left unchanged.
    ''' </summary>
    Public Function CleanUpInvalidDateTimes()
        Dim conn As DbConnection = Nothing
        Dim trans As DbTransaction = Nothing
        Dim sErr As String = ""
        Dim bRet As Boolean = True

        Try
            conn = modDatabase.NewDBConnection(modDatabase.g_sConn, CType(-1, modDatabase.DB_TYPES))
            conn.Open()

            trans = conn.BeginTransaction

            For Each sTable As String In modDatabase.g_htTableCreateStatements.Keys
                Dim fields As List(Of String) = modDatabase.GetTableFieldsList(sTable, conn, trans)
                Dim sSQL As String = ""
                Dim sCountWhere As String = ""
                If fields.Contains("updated_at") Then
                    sSQL &= ClearTimeZone("updated_at", sCountWhere)
                End If
                If fields.Contains("zone_updated_at") Then
                    sSQL &= ClearTimeZone("zone_updated_at", sCountWhere)
                End If
                If fields.Contains("created_at") Then
                    sSQL &= ClearTimeZone("created_at", sCountWhere)
                End If
                If fields.Contains("deleted_at") Then
                    sSQL &= ClearTimeZone("deleted_at", sCountWhere)
                End If
                If fields.Contains("timestamp") Then
                    sSQL &= ClearTimeZone("timestamp", sCountWhere)
                End If
                If fields.Contains("starts_at") Then
                    sSQL &= ClearTimeZone("starts_at", sCountWhere)
                End If
                If fields.Contains("ends_at") Then
                    sSQL &= ClearTimeZone("ends_at", sCountWhere)
                End If
                If fields.Contains("start_date") Then
                    sSQL &= ClearTimeZone("start_date", sCountWhere)
                End If
                If fields.Contains("end_date") Then
                    sSQL &= ClearTimeZone("end_date", sCountWhere)
                End If
                If fields.Contains("date_start") Then
                    sSQL &= ClearTimeZone("date_start", sCountWhere)
                End If
                If fields.Contains("date_end") Then
                    sSQL &= ClearTimeZone("date_end", sCountWhere)
                End If
                If fields.Contains("activation_date") Then
                    sSQL &= ClearTimeZone("activation_date", sCountWhere)
                End If
                If fields.Contains("expiration_date") Then
                    sSQL &= ClearTimeZone("expiration_date", sCountWhere)
                End If
                ' An empty sSQL means the table has none of the listed date columns and is
                ' skipped.
                If sSQL <> "" Then
                    sSQL = sSQL.TrimEnd(",")
                    ' Removes the final " OR " (4 characters) left by the last ClearTimeZone call.
                    ' This is only reached when at least one column was added, so the length is
                    ' always at least 4.
                    sCountWhere = sCountWhere.Substring(0, sCountWhere.Length - 4)
                    Dim sCountField As String = "id"
                    ' COUNT counts non-NULL values of the chosen column. For the settings table,
                    ' updated_at is counted instead of id.
                    If sTable = "settings" Then
                        sCountField = "updated_at"
                    End If
                    Dim lCount As Long = modDatabase.ExecuteScalarQuery("SELECT COUNT(" & sCountField & ") FROM " & sTable & " WHERE " & sCountWhere, "", conn, trans, sErr)
                    ' The UPDATE has no WHERE clause and rewrites every row, so the count is only
                    ' used to skip tables where no value ends in Z. The result of the update is
                    ' not checked.
                    If lCount > 0 Then
                        sSQL = "UPDATE " & sTable & " SET " & sSQL
                        modDatabase.ExecuteNonQuery(sSQL, sErr, conn, trans)
                    End If
                End If

            Next


        Catch ex As Exception
            modXpressEntry.AddToAppSpecificDatabaseLog(modGeneral.GetExceptionText(ex, 25), LOG_TYPE.Warning)
            bRet = False
        Finally
            ' The transaction is committed in every case where it exists, including after a caught
            ' exception, so tables cleaned before the error keep their changes.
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
        Return bRet
    End Function

#Region "Convert Pictures to Thumbnails"
    ''' <summary>
    ''' Reads one value from the settings table by name. A stored NULL returns Nothing, a missing
    ''' row returns objDefault (through GetFieldFromWhereClause), and an exception returns
    ''' objDefault. The quote in the name is doubled because it becomes a SQL literal.
    ''' </summary>
    Private Function LoadSetting(field As String, objDefault As Object)
        Dim bOk As Boolean = True
        Dim conn As DbConnection = Nothing

        bOk = False
        Dim objRes As Object
        conn = modDatabase.NewDBConnection(modDatabase.g_sConn, CType(-1, modDatabase.DB_TYPES))
        conn.Open()
        Try
            ' A connection is passed in, so GetFieldFromWhereClause does not open or close one
            ' itself; this function closes it in Finally.
            objRes = GetFieldFromWhereClause("WHERE name='" & Replace(field, "'", "''") & "'", "settings", "value", objDefault, conn, Nothing)
            If objRes Is DBNull.Value Then
                Return Nothing
            Else
                Return objRes
            End If

        Catch ex As Exception
            Return objDefault
        Finally
            If bOk <> True Then
                conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Selects one column, aliased FieldValue, from sTable with sWhere appended verbatim, so any
    ''' values in sWhere must already be escaped by the caller. If several rows match, the last one
    ''' read wins. If none match, or an error occurs, objDefault is returned. The connection is
    ''' opened and closed here only when conn is Nothing.
    ''' </summary>
    Private Function GetFieldFromWhereClause(sWhere As String, sTable As String, sField As String, objDefault As Object, conn As DbConnection, trans As DbTransaction) As Object

        Dim dr As DbDataReader = Nothing
        Dim cmd As DbCommand = Nothing
        Dim sSQL As String = ""
        Dim bRet As Boolean = False
        Dim objRet As Object = Nothing
        Dim bOwnConn As Boolean = conn Is Nothing
        Try


            ' For users.name the full-name expression from modDatabase replaces the plain column.
            If sTable = "users" And sField = "name" Then
                sSQL = "Select " & modDatabase.GetSQLForFullName() & " AS FieldValue FROM " & sTable & " " & sWhere
            Else
                sSQL = "Select " & sField & " As FieldValue FROM " & sTable & " " & sWhere
            End If

            If bOwnConn Then
                conn = modDatabase.NewDBConnection(modDatabase.g_sConn, CType(-1, modDatabase.DB_TYPES))
                conn.Open()
            End If

            cmd = modDatabase.NewDbCommand(sSQL, conn)
            If trans IsNot Nothing Then
                cmd.Transaction = trans
            End If
            dr = cmd.ExecuteReader()
            If dr.HasRows Then
                While dr.Read()
                    objRet = dr.Item("FieldValue")
                    bRet = True
                End While
            End If
            dr.Close()

            If bRet = False Then
                objRet = objDefault
            End If

        Catch ex As Exception
            objRet = objDefault
            modXpressEntry.AddToAppSpecificDatabaseLog(modGeneral.GetExceptionText(ex, 25), LOG_TYPE.Warning)
        Finally
            If bOwnConn Then
                modDatabase.CloseCmdAndConn(cmd, conn)
            End If
        End Try
        Return objRet

    End Function


    ''' <summary>
    ''' Creates a thumbnail and a tiny image for every picture not yet flagged thumbnails_created
    ''' and stores them with picture_size. Invalid images are deleted instead. It returns True when
    ''' at least one candidate row was found and False when there were none or the query failed.
    ''' sResult carries the message for the user.
    ''' </summary>
    Public Function ConvertPicturesToThumbnails(ByRef sResult As String, Optional ctlUpdate As Control = Nothing, Optional ByRef conn As DbConnection = Nothing, Optional ByRef trans As DbTransaction = Nothing, Optional iThumbQuality As Integer = 50, Optional iThumbSIZE As Integer = 200, Optional cbUpdateUI As UpdateUIDelegate = Nothing) As Boolean
        Dim bRet As Boolean = False
        Dim ep As EncoderParameters = Nothing
        Dim ici As ImageCodecInfo = Nothing
        Dim ep2 As EncoderParameters = Nothing
        Dim ici2 As ImageCodecInfo = Nothing

        Dim sSQL As String

        If modDatabase.g_iConnType = modDatabase.DB_TYPES.SQLITE Then
            ' On SQLite the picture is cast to BLOB so the column reads back as a byte array for
            ' the Byte() assignment below.
            sSQL = "SELECT pictures.id as picture_id, CAST(pictures.picture AS BLOB) as picture FROM pictures WHERE (thumbnails_created = 0 OR thumbnails_created IS NULL) AND picture IS NOT NULL;"
        Else
            sSQL = "SELECT pictures.id as picture_id, pictures.picture               as picture FROM pictures WHERE (thumbnails_created = 0 OR thumbnails_created IS NULL) AND picture IS NOT NULL;"
        End If

        Dim bOwnConn As Boolean = conn Is Nothing
        Dim dba As DbDataAdapter = Nothing
        Dim dt As DataTable = Nothing
        Dim iCount As Integer = 0

        Try
            If cbUpdateUI IsNot Nothing Then
                cbUpdateUI.Invoke(ctlUpdate, "Finding New Thumbnails")
            End If

            ' conn and trans are ByRef. When the caller passes a connection but no transaction,
            ' the transaction created here is handed back, and the caller must commit it, because
            ' this function commits only when it opened the connection itself.
            If conn Is Nothing Then
                conn = modDatabase.NewDBConnection(modDatabase.g_sConn, CType(-1, modDatabase.DB_TYPES))
                conn.Open()
            End If

            If trans Is Nothing Then
                trans = conn.BeginTransaction
            End If

            dba = modDatabase.NewDbDataAdapter(sSQL, conn)
            If trans IsNot Nothing Then
                dba.SelectCommand.Transaction = trans
            End If

            dt = New DataTable
            dba.Fill(dt)

            'Now process every row.
            Dim cmd As DbCommand = modDatabase.NewDbCommand("UPDATE pictures SET picture_size=@picture_size, thumbnails_created=1, thumbnail=@thumbnail, tiny=@tiny WHERE pictures.id=@picture_id", conn)
            If trans IsNot Nothing Then
                cmd.Transaction = trans
            End If
            ' The parameter order is relied upon: indexes 0 to 3 are set by position further down.
            cmd.Parameters.Add(modDatabase.NewDbParameter("@picture_size", DbType.Int32, Nothing))
            cmd.Parameters.Add(modDatabase.NewDbParameter("@thumbnail", DbType.Binary, Nothing))
            cmd.Parameters.Add(modDatabase.NewDbParameter("@tiny", DbType.Binary, Nothing))
            cmd.Parameters.Add(modDatabase.NewDbParameter("@picture_id", DbType.Int32, Nothing))


            Dim i As Integer = 0
            For Each dr As DataRow In dt.Rows
                ' Set for each row found, including rows later deleted or failing, so True means
                ' "candidates existed", not "all converted".
                bRet = True
                i += 1
                Dim sMsg As String = ""
                If cbUpdateUI IsNot Nothing Then
                    cbUpdateUI.Invoke(ctlUpdate, "Updating Thumbnail " & i & "/" & dt.Rows.Count)
                End If
                Try
                    Dim bUpdated As Boolean
                    Dim picture As Byte() = dr.Item("picture")

                    ' Pictures that fail IsValidImage are deleted and not counted. The id is
                    ' concatenated from the row value, and the delete result is not checked.
                    If IsValidImage(picture) = False Then
                        Dim sDelete As String = "DELETE FROM pictures WHERE id=" & dr.Item("picture_id")
                        Dim sErr As String = ""
                        modDatabase.ExecuteNonQuery(sDelete, sErr, conn, trans)
                        Continue For
                    End If

                    ' The full-size thumbnail uses the requested size and quality. The tiny
                    ' version is fixed at 50 and 80 with the extra flag set. The same encoder
                    ' variables are passed on every row.
                    Dim thumbnail As Byte() = ConvertPictureToThumbnail(picture, iThumbSIZE, iThumbQuality, False, ep, ici)
                    Dim tiny As Byte() = ConvertPictureToThumbnail(picture, 50, 80, True, ep2, ici2)

                    If modDatabase.g_iConnType = modDatabase.DB_TYPES.SQLSERVER Then
                        ' For SQL Server, the images are written as hex binary literals (0x...)
                        ' built into the statement text instead of through the prepared command.
                        Dim sSqlUpdate As String = "UPDATE pictures SET thumbnail=0x" & modByteFunctions.BytesToHexString(thumbnail).ToString & ", tiny=0x" & modByteFunctions.BytesToHexString(tiny).ToString & ", picture_size=" & picture.Length & ", thumbnails_created=1 WHERE pictures.id=" & dr.Item("picture_id")
                        bUpdated = modDatabase.ExecuteNonQuery(sSqlUpdate, sMsg, conn, trans) <> 0
                    ElseIf modDatabase.g_iConnType = modDatabase.DB_TYPES.SQLITE Or modDatabase.g_iConnType = modDatabase.DB_TYPES.SQLITE Then
                        cmd.Parameters(0).Value = picture.Length
                        cmd.Parameters(1).Value = thumbnail
                        cmd.Parameters(2).Value = tiny
                        cmd.Parameters(3).Value = dr.Item("picture_id")
                        ' The prepared command is reused with new parameter values per row. The
                        ' linked users' updated_at is then touched; the result of that update is
                        ' not checked.
                        bUpdated = cmd.ExecuteNonQuery <> 0
                        Dim sSqlUpdate As String = "Update users set updated_at=NOW() where picture_id=" & dr.Item("picture_id")
                        modDatabase.ExecuteNonQuery(sSqlUpdate, "", conn, trans)
                    End If
                Catch ex As Exception
                    modXpressEntry.AddToAppSpecificDatabaseLog(modGeneral.GetExceptionText(ex, 25), LOG_TYPE.Warning)
                    Continue For
                End Try
                ' Rows whose conversion or update threw are logged and skipped, so they do not
                ' add to iCount. The count is of rows neither deleted nor failed, not of
                ' successful updates.
                iCount += 1

            Next
            If iCount > 0 Then
                sResult = iCount & " images converted to thumbnails!"
            Else
                sResult = "No images to convert to thumbnails."
            End If

        Catch ex As Exception
            ' An error outside the per-row handler replaces any count message.
            sResult = "Error Converting! : " & ex.Message
        Finally
            ' The commit happens in Finally even after an exception, so rows updated or deleted
            ' before the error are kept.
            If bOwnConn Then
                If trans IsNot Nothing Then
                    trans.Commit()
                End If
                If conn IsNot Nothing Then
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                    End If
                    conn.Dispose()
                    conn = Nothing
                End If
            End If
            If dba IsNot Nothing Then
                dba.Dispose()
            End If
            If dt IsNot Nothing Then
                dt.Dispose()
            End If
        End Try

        Return bRet
    End Function
#End Region


End Module
