' Database helpers for the entry-services host. They store fingerprint rows, load doors and
' readers into model lists, and count readers holding ID-scan licenses against the globally loaded
' license count. They also write rows with REPLACE, trim server_logs by age or row count, manage
' reader credentials, GUIDs and auto-created doors, and build search filters as literal SQL text.
' Most methods open a connection from g_sConn when none is given and close it in Finally;
' SaveFingerPrint and ReplaceRecord can instead run on a caller's open connection and transaction.
' SaveOrUpdateReaderCredentialAndGUID chains the pieces: it looks up the reader, updates or
' inserts it, then may call FindOrCreateDoor and link the door to the reader.
Imports System.Data.Common
Imports System.Net.Mail
Imports System.Web
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Encryption
Imports Ralvaria.Models
Imports Ralvaria.RFID
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports XPressReports
Imports XPressReports.HelperFunctions


Partial Public Module modXpressEntry

    ''' <summary>
    ''' Inserts one fingerprints row. Byte arrays passed in are stored as given; otherwise the
    ''' Base64 strings are decoded. A connection passed in must already be open and is left open;
    ''' the transaction is attached only when supplied.
    ''' </summary>
    Public Sub SaveFingerPrint(ByVal sUserID As String, ByVal sTemplateType As String, _
                               ByVal sRawData As String, ByVal sTemplate As String, _
                               ByVal iFinger As Integer, Optional baFP() As Byte = Nothing, _
                               Optional baFPTemplate() As Byte = Nothing, _
                               Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing)

        ' Records whether this call owns the connection, so Finally closes only a connection it
        ' opened itself.
        Dim bCloseConn As Boolean = (conn Is Nothing)
        Dim comm As DbCommand = Nothing
        Try
            If bCloseConn Then
                conn = NewDBConnection(g_sConn)
                conn.Open()
            End If

            comm = NewDbCommand("", conn)
            If (trans IsNot Nothing) Then
                comm.Transaction = trans
            End If
            comm.CommandText = "INSERT INTO fingerprints (user_id, template, raw_data, template_type, finger, updated_at, created_at) VALUES (@user_id, @template, @raw_data, @template_type, @finger, @updated_at, @created_at)"
            If baFP Is Nothing Then
                ' Invalid Base64 throws here; the Catch below logs the error and rethrows it.
                baFP = Convert.FromBase64String(sRawData)
            End If
            If baFPTemplate Is Nothing Then
                baFPTemplate = Convert.FromBase64String(sTemplate)
            End If

            ' Parameters are declared empty and then filled by name, so each name must match a
            ' placeholder in CommandText.
            comm.Parameters.Add(NewDbParameter("@user_id", DbType.Int32, Nothing, -1))
            comm.Parameters.Add(NewDbParameter("@template", DbType.Binary, Nothing, -1))
            comm.Parameters.Add(NewDbParameter("@raw_data", DbType.Binary, Nothing, -1))
            comm.Parameters.Add(NewDbParameter("@template_type", DbType.Int32, Nothing, -1))
            comm.Parameters.Add(NewDbParameter("@finger", DbType.Int32, Nothing, -1))
            comm.Parameters.Add(NewDbParameter("@updated_at", DbType.DateTime, Nothing, -1))
            comm.Parameters.Add(NewDbParameter("@created_at", DbType.DateTime, Nothing, -1))
            ' Val reads only a leading number, so "42x" gives 42 and "abc" gives 0 without raising
            ' an error; the same applies to the template type.
            comm.Parameters("@user_id").Value = CInt(Val(sUserID))
            comm.Parameters("@template").Value = baFPTemplate
            comm.Parameters("@raw_data").Value = baFP
            comm.Parameters("@template_type").Value = CInt(Val(sTemplateType))
            comm.Parameters("@finger").Value = iFinger
            comm.Parameters("@updated_at").Value = UtcNowForDBInsert()
            comm.Parameters("@created_at").Value = UtcNowForDBInsert()
            comm.ExecuteNonQuery()
        Catch ex As Exception
            ' Errors are logged and rethrown, so callers can tell that the insert failed.
            AddToAppSpecificDatabaseLog("Error saving fingerprint to database: " & ex.Message, LOG_TYPE.ERROR)
            Throw
        Finally
            If bCloseConn Then
                CloseCmdAndConn(comm, conn)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Returns non-deleted doors sorted by name, each row wrapped in DoorData. Returns Nothing when
    ''' the query yields no table, or an empty list when there are no rows.
    ''' </summary>
    Public Function GetAllDoors(ByRef serr As String) As List(Of DoorData)
        Dim dt As DataTable = GetDataTableBySQL("SELECT d.* FROM doors d " & " WHERE d.deleted_at IS NULL " & _
                                " ORDER by d.name ASC", Nothing, Nothing, serr)
        If dt IsNot Nothing Then
            dt.TableName = "doors"
        End If
        If dt Is Nothing Then
            Return Nothing
        End If

        Dim doorList As New List(Of DoorData)

        For Each row As DataRow In dt.Rows
            Dim ncData As New DoorData(row)
            doorList.Add(ncData)
        Next

        Return doorList
    End Function

    ''' <summary>
    ''' Loads non-deleted readers joined to their optional status row and RFID reader. Because
    ''' rf.deleted_at is also NULL when no RFID reader matches the LEFT JOIN, readers without one
    ''' still pass the filter.
    ''' </summary>
    Public Function GetAllReaderData(ByVal bExcludeServerReaders As Boolean,
                                     ByVal bHandheldsOnly As Boolean,
                                     Optional ByRef sErr As String = "") As List(Of ReaderData)
        Dim sExtra As String = ""
        ' Server readers are those with server_reader nonzero; this flag drops them.
        If bExcludeServerReaders Then
            sExtra = " AND (server_reader=0) "
        End If

        Dim sExtraHandheld As String = ""
        ' Handheld readers are recognised only by having a non-empty guid.
        If bHandheldsOnly Then
            sExtraHandheld = " AND (guid IS NOT NULL and guid <> '') "
        End If



        ' The aliases reader_id, rfid_id and rfid_name keep the two tables' id and name columns
        ' apart in the result.
        Dim dt As DataTable = GetDataTableBySQL("SELECT r.name, r.id AS reader_id, rf.id AS rfid_id, rf.name AS rfid_name,reader_status.last_synced_at,
                            reader_status.last_sync_version, reader_status.last_ip_address, reader_status.is_online, r.* FROM readers r LEFT JOIN reader_status on reader_status.id=r.id LEFT JOIN rfid_readers rf ON r.rfid_reader_id = rf.id" & _
                                        " WHERE r.deleted_at IS NULL AND rf.deleted_at IS NULL " & sExtra & sExtraHandheld & " ORDER by r.name asc", Nothing, Nothing, sErr)
        If dt IsNot Nothing Then
            dt.TableName = "readers"
        End If
        If dt Is Nothing Then
            Return Nothing
        End If

        Dim readerList As New List(Of ReaderData)

        For Each row As DataRow In dt.Rows
            Dim ReaderData As New ReaderData(row)
            ' A reader with a reader_status row (is_online is NOT NULL there) carries its status.
            If Not IsDBNull(row("is_online")) Then ReaderData.reader_status = New ReaderStatusData(row)
            readerList.Add(ReaderData)
        Next

        Return readerList


    End Function

    ''' <summary>
    ''' Counts non-deleted readers holding either ID-scan license. It returns 0 at once when no
    ''' license string or no positive license count is loaded. Passing iReaderID leaves that reader
    ''' out, so the count covers only the other readers.
    ''' </summary>
    Public Function GetIDScanReaderCountData(Optional ByRef sErr As String = "", Optional ByVal iReaderID As Integer = -1) As Integer
        If String.IsNullOrEmpty(g_sIDScanLicense) Or g_iIDScanLicenseCount <= 0 Then
            Return 0
        End If

        Dim sSQL As String = "SELECT count(*) as count FROM readers where deleted_at IS NULL AND ((id_scan_license IS NOT NULL AND id_scan_license <> '') OR (id_scan_mrz_license IS NOT NULL AND id_scan_mrz_license <> ''))"

        If iReaderID <> -1 Then
            sSQL = sSQL & " AND id != " & iReaderID
        End If

        Dim dt As DataTable = GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)

        If dt Is Nothing Then
            Return 0
        End If

        Dim iCount As Integer = 0
        ' count(*) yields a single row, so the loop just takes its value.
        For Each row As DataRow In dt.Rows
            iCount = row("count")
        Next

        Return iCount
    End Function

    ''' <summary>
    ''' These three getters return the globally loaded ID-scan license values; sErr is never set by
    ''' them.
    ''' </summary>
    Public Function GetIDScanLicenseData(Optional ByRef sErr As String = "") As String
        Return g_sIDScanLicense
    End Function

    Public Function GetIDScanMRZLicenseData(Optional ByRef sErr As String = "") As String
        Return g_sIDScanMRZLicense
    End Function

    Public Function GetIDScanLicenseCountData(Optional ByRef sErr As String = "") As Integer
        Return g_iIDScanLicenseCount
    End Function


    Public Function ReplaceRecord(ByVal lsFields As List(Of String), ByVal loData As List(Of Object), ByVal sTable As String,
                               ByVal sConnString As String, Optional ByRef iRowsAffected As Integer = 0,
                               Optional ByRef conn As DbConnection = Nothing, Optional ByRef trans As DbTransaction = Nothing,
                               Optional ByRef sErr As String = "", Optional bCloseConn As Boolean = True, Optional ByRef iLastInsertedID As Integer = -1) As Boolean

        Dim comm As DbCommand = Nothing
        Dim bSuccess As Boolean = False


        ' An empty field list is not rejected here; trimming the trailing comma below then throws,
        ' and the Catch reports it in sErr.
        If (lsFields.Count <> loData.Count) AndAlso lsFields.Count > 0 Then

            sErr = "Data to insert is no good."
            Return False
        End If

        Try
            If conn Is Nothing Then
                conn = NewDBConnection(sConnString)
                conn.Open()
            End If
            comm = conn.CreateCommand()

            If (trans IsNot Nothing) Then
                comm.Transaction = trans
            End If


            ' Build sql with params

            Dim sFieldList As String = ""
            Dim sParamList As String = ""
            For iPos As Integer = 0 To lsFields.Count - 1
                Dim sField As String = lsFields(iPos)
                Dim obj As Object = loData(iPos)
                ' Nothing becomes DBNull so the parameter sends SQL NULL.
                obj = IIf(obj Is Nothing, DBNull.Value, obj)

                sFieldList = sFieldList & sField & ","
                sParamList = sParamList & "@" & sField & ","

                AddNewDBParameter(comm, "@" + sField, obj)

            Next
            ' Drops the trailing comma left by the loop.
            sFieldList = sFieldList.Substring(0, sFieldList.Length - 1)
            sParamList = sParamList.Substring(0, sParamList.Length - 1)

            comm.CommandText = "REPLACE INTO " & sTable & " (" & sFieldList & ") VALUES (" & sParamList & ")"
            iRowsAffected = comm.ExecuteNonQuery


            ' The identity is read on the same connection, since the last inserted id is tracked
            ' per connection.
            iLastInsertedID = ExecuteScalarQuery(SQL_LAST_INSERTED_IDENTITY(conn), sConnString, conn, Nothing, "")

        Catch x As Exception
            ' If the identity read fails after the REPLACE succeeded, sErr is set but the function
            ' still returns True.
            sErr = "Database insert failed: " & x.Message
        Finally
            ' With bCloseConn False the caller's connection stays open, and only the command is
            ' disposed.
            If bCloseConn Then
                CloseCmdAndConn(comm, conn)
            Else
                If comm IsNot Nothing Then
                    comm.Dispose()
                End If
            End If
        End Try


        Return iRowsAffected > 0

    End Function

    ''' <summary>
    ''' Trims server_logs by age in days and by maximum row count; a value of 0 or less skips that
    ''' step. SQLite goes through the shared ExecuteNonQuery helper; other databases use T-SQL on a
    ''' dedicated connection with a long timeout.
    ''' </summary>
    Public Sub ApplyMaxLogSizes(ByVal iAge As Integer, ByVal iSize As Integer)
        If g_iConnType = DB_TYPES.SQLITE Then
            If iAge > 0 Then
                AddToAppSpecificDatabaseLog("Deleting Server Logs by age = " & iAge, LOG_TYPE.DEBUG)
                ' delete old records
                Dim sSQL As String = "DELETE from server_logs WHERE created_at < datetime('now', '-" & iAge & " days')"
                ExecuteNonQuery(sSQL, "", Nothing, Nothing, 0)
            End If

            If iSize > 0 Then
                AddToAppSpecificDatabaseLog("Deleting Server Logs by size = " & iSize, LOG_TYPE.DEBUG)
                ' delete all records over the max
                Dim sSQL As String = "DELETE FROM server_logs WHERE id IN (select id from server_logs order by created_at DESC LIMIT 999999999 OFFSET " & iSize & ")"
                ExecuteNonQuery(sSQL, "", Nothing, Nothing, 0)
            End If
        Else
            If iAge > 0 Then
                Dim comm As DbCommand = Nothing
                AddToAppSpecificDatabaseLog("Deleting Server Logs by age = " & iAge, LOG_TYPE.DEBUG)
                Dim conn As DbConnection = NewDBConnection(g_sConn)
                ' delete old records
                Dim sSQL As String = "DELETE from server_logs WHERE created_at < DATEADD(day, -" & iAge & ", '" & Format(Date.Now, "yyyy-MM-dd HH:mm:ss.FFF") & "')"
                Try
                    conn.Open()

                    comm = NewDbCommand(sSQL, conn)
                    ' 600 seconds allows large deletes to finish before the command times out.
                    comm.CommandTimeout = 600
                    comm.ExecuteNonQuery()
                Catch exc As Exception
                    AddToAppSpecificDatabaseLog("Error  Deleting Server Logs by age = " & iAge & vbCrLf & GetExceptionText(exc, 25), LOG_TYPE.ERROR)
                Finally
                    ' Close the connection to the database
                    If conn IsNot Nothing Then
                        If conn.State = ConnectionState.Open Then
                            conn.Close()
                        End If
                        conn.Dispose()
                        conn = Nothing
                    End If
                    If comm IsNot Nothing Then
                        comm.Dispose()
                        comm = Nothing
                    End If
                End Try
                AddToAppSpecificDatabaseLog("Done Deleting Server Logs by age = " & iAge, LOG_TYPE.DEBUG)
            End If

            If iSize > 0 Then
                Dim comm As DbCommand = Nothing
                AddToAppSpecificDatabaseLog("Deleting Server Logs by size = " & iSize, LOG_TYPE.DEBUG)
                Dim conn As DbConnection = NewDBConnection(g_sConn)
                ' delete all records over the max
                Dim sSQL As String = "DELETE FROM server_logs where id < (SELECT id FROM (SELECT (ROW_NUMBER() OVER (ORDER BY id DESC)) AS RowNum, id FROM server_logs) as T WHERE T.RowNum=" & iSize & ")"
                Try
                    conn.Open()

                    comm = NewDbCommand(sSQL, conn)
                    comm.CommandTimeout = 600
                    comm.ExecuteNonQuery()
                Catch exc As Exception
                    AddToAppSpecificDatabaseLog("Error  Deleting Server Logs by age = " & iAge & vbCrLf & GetExceptionText(exc, 25), LOG_TYPE.ERROR)
                Finally
                    ' Close the connection to the database
                    If conn IsNot Nothing Then
                        If conn.State = ConnectionState.Open Then
                            conn.Close()
                        End If
                        conn.Dispose()
                        conn = Nothing
                    End If
                    If comm IsNot Nothing Then
                        comm.Dispose()
                        comm = Nothing
                    End If
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the credential to an empty string. It returns True only if a row changed, so an unknown
    ''' id gives False; -1 is rejected up front.
    ''' </summary>
    Public Function ClearReaderCredential(ByVal iReaderID As Integer, ByRef sErr As String) As Boolean
        If iReaderID = -1 Then
            sErr = "Invalid Input Data.  Reader_id: " & iReaderID
            Return False
        End If
        Dim sSQL As String = "UPDATE readers set credential = '' WHERE id=" & iReaderID
        Return ExecuteNonQuery(sSQL, sErr, Nothing, Nothing, 0) > 0
    End Function

    ''' <summary>
    ''' Create or edit Reader Credential and GUID.
    ''' </summary>
    ''' <returns></returns>
    Public Function SaveOrUpdateReaderCredentialAndGUID(ByRef iReaderID As Integer, ByVal sCred As String, ByVal sGUID As String, sName As String, bHandheldWizard As Boolean, ByRef sErr As String) As Boolean
        ' Runs on one connection without starting a transaction, so the update or insert and the
        ' door link are not atomic. On insert, InsertRecord returns the new id through the ByRef
        ' iReaderID, which the door link and the caller then use.
        Dim bSuccess As Boolean = False
        Dim sSQL As String = ""
        Dim conn As DbConnection = Nothing, trans As DbTransaction = Nothing
        Dim params As New List(Of DbParameter)
        params.Add(NewDbParameter("@id", DbType.Int32, iReaderID, g_iConnType))


        Try
            conn = NewDBConnection(g_sConn)
            conn.Open()

            Dim dr As DataRowCollection = GetDataRowsBySQL("SELECT * FROM readers where id = @id", params, conn, trans, "")

            Dim lsFields As New List(Of String)
            Dim loData As New List(Of Object)
            lsFields.Add("name")
            loData.Add(sName)
            lsFields.Add("guid")
            loData.Add(sGUID)
            lsFields.Add("credential")
            ' An empty credential is stored as NULL here, whereas ClearReaderCredential writes ''.
            If sCred = "" Then
                loData.Add(Nothing)
            Else
                loData.Add(sCred)
            End If
            lsFields.Add("updated_at")
            loData.Add(UtcNowForDBInsert())
            lsFields.Add("deleted_at")
            ' On update, deleted_at is cleared, which restores a soft-deleted reader.
            loData.Add(DBNull.Value)


            ' An existing reader is updated with the shared field list; a new one also needs a
            ' profile and created_at.
            If dr.Count > 0 Then
                'Update existing reader
                If UpdateRecord(lsFields, loData, "readers", g_sConn, "WHERE id = " & iReaderID, 0, conn, trans, sErr, False) Then
                    bSuccess = True
                Else
                    bSuccess = False
                End If
            Else
                ' insert new row
                'add required field data
                Dim iProfileID As Integer = -1
                ' Uses the configured handheld profile when it is positive, otherwise the id of
                ' the reader_profiles row named "Default".
                If (g_Settings.HandheldSetupReaderProfileID > 0) Then
                    iProfileID = g_Settings.HandheldSetupReaderProfileID
                Else
                    iProfileID = GetIDFromField("Default", "reader_profiles", "name", 1, False, conn, trans, False)
                End If
                lsFields.Add("profile_id")
                loData.Add(iProfileID)
                lsFields.Add("created_at")
                loData.Add(UtcNowForDBInsert())

                If InsertRecord(lsFields, loData, "readers", g_sConn, 0, conn, trans, sErr, False, iReaderID) Then
                    bSuccess = True
                Else
                    bSuccess = False
                End If
            End If

            ' In the handheld wizard with auto-create on, a door named after the reader is found
            ' or made and linked, e.g. reader "Gate 3" gets "Gate 3 Door". FindOrCreateDoor uses
            ' its own connections, not this one.
            If (bHandheldWizard) Then
                If bSuccess Then
                    If (g_Settings.HandheldSetupAutoCreateDoors) Then
                        Dim iDoorId As Integer = FindOrCreateDoor(sName & " Door")
                        If iDoorId = -1 Then
                            bSuccess = False
                            sErr = "Save Reader Credential : door could not be created: " & sName & " Door"
                        Else
                            ' The outcome of this link update does not change bSuccess.
                            ExecuteNonQuery("UPDATE readers set updated_at=NOW(), door_id=" & iDoorId & " WHERE id=" & iReaderID, sErr, conn, trans, 0)
                        End If
                    End If
                End If
            End If


        Catch exc As Exception
            bSuccess = False
            sErr = "Save Reader Credential : " & exc.Message & " : " & sSQL
        Finally
            ' Close the connection to the database
            If conn IsNot Nothing Then
                ' Closes only if open, then disposes, so a failed Open still releases the
                ' connection.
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
    ''' Looks up a door by exact name, including soft-deleted ones, and takes the first match. A
    ''' deleted match is restored and its id returned. Otherwise a new door is inserted between the
    ''' first outside zone and the first inside zone. Returns -1 if the insert fails.
    ''' </summary>
    Public Function FindOrCreateDoor(ByVal sDoorName As String) As Integer
        Dim iDoorID As Integer = -1
        Dim dtDoor As DataRowCollection = GetDataRowsBySQL("SELECT * FROM doors where name =@name",
                                                              New List(Of DbParameter) From {NewDbParameter("@name", DbType.String, sDoorName, -1)},
                                                              Nothing, Nothing, "")
        If dtDoor IsNot Nothing AndAlso dtDoor.Count > 0 Then
            iDoorID = NullToInteger(dtDoor(0)("id"), -1)
            ' Clearing deleted_at brings a soft-deleted door back instead of creating a duplicate
            ' name.
            If Not dtDoor(0)("deleted_at") Is DBNull.Value Then ' door was deleted...
                'need to restore door
                Dim sSQL As String = "update doors set updated_at=NOW(), deleted_at=NULL WHERE id=" & iDoorID
                ExecuteNonQuery(sSQL, "", Nothing, Nothing, 0)
            End If
            Return iDoorID
        End If

        ' else create door
        Dim lsFields As New List(Of String)
        Dim loData As New List(Of Object)
        lsFields.Add("name")
        loData.Add(sDoorName)

        ' Get the first Outside/Garbage/Undefined zone
        Dim iZoneIDOutside As Integer = ExecuteScalarQuery("SELECT id from zones where zone_outside <> 0 and deleted_at IS NULL LIMIT 1", "", Nothing, Nothing, "")
        If (iZoneIDOutside = 0) Then
            iZoneIDOutside = -1
        End If

        ' Get the first Zone that isn't the Outside/Garbage/Undefined zone
        Dim iZoneIDInside As Integer = ExecuteScalarQuery("SELECT id from zones where zone_outside = 0 and deleted_at IS NULL LIMIT 1", "", Nothing, Nothing, "")
        If (iZoneIDInside = 0) Then
            iZoneIDInside = -1
        End If

        ' zone_1 is the outside side of the door and zone_2 the inside.
        lsFields.Add("zone_1_id")
        loData.Add(iZoneIDOutside)

        lsFields.Add("zone_2_id")
        loData.Add(iZoneIDInside)

        lsFields.Add("created_at")
        loData.Add(UtcNowForDBInsert())
        lsFields.Add("updated_at")
        loData.Add(UtcNowForDBInsert())

        ' InsertRecord returns the new door id through its last ByRef argument.
        If Not InsertRecord(lsFields, loData, "doors", g_sConn, 0, Nothing, Nothing, "", True, iDoorID) Then
            iDoorID = -1
        End If
        Return iDoorID
    End Function

    ''' <summary>
    ''' Clears the credential on every reader row, deleted ones included. Any non-negative count
    ''' counts as success, so a table with no readers still returns True, and sErr carries a message
    ''' even on success.
    ''' </summary>
    Public Function ClearAllReaderCredentials(ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = False
        Dim sSQL As String = ""
        Try


            sSQL = "UPDATE readers SET credential='', updated_at = NOW();"
            Dim iRecordsAffected As Integer = ExecuteNonQuery(sSQL, "", Nothing, Nothing, 0)

            If iRecordsAffected >= 0 Then
                sErr = "Credentials Cleared: " & sSQL
                bSuccess = True
            Else
                sErr = "SQL did not clear credentials: " & sSQL
                bSuccess = False
            End If


        Catch exc As Exception
            bSuccess = False
            sErr = "Clear All Reader Credentials : " & exc.Message & " : " & vbCrLf & sSQL
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Builds a search filter in which each space-separated term must match at least one field: OR
    ''' within a term, AND across terms. Fields {name,email} with "jo sm" give " WHERE  ((name LIKE
    ''' '%jo%' OR email LIKE '%jo%') AND (name LIKE '%sm%' OR email LIKE '%sm%'))". An empty search
    ''' term returns "".
    ''' </summary>
    Public Function CreateSqlWHERE(ByVal sFields As List(Of String), ByVal sSearchTerm As String, Optional ByVal bIncludeWHERE As Boolean = True) As String
        Dim sSQL As String = ""
        If sSearchTerm <> "" Then
            ' Consecutive spaces yield an empty term, which becomes LIKE '%%' and matches any
            ' non-null value.
            Dim saSearchTerms As String() = Split(sSearchTerm, " ")

            For iPos As Integer = 0 To saSearchTerms.Length - 1
                Dim sTerm As String = saSearchTerms(iPos)

                sSQL = sSQL & "("
                For Each sField As String In sFields
                    ' Single quotes in the term are doubled for the SQL literal, and backslashes are
                    ' matched with the single-character wildcard '_'.
                    sSQL = sSQL & sField & " LIKE '%" & sTerm.Replace("\", "_").Replace("'", "''") & "%' OR "
                Next
                ' Removes the trailing " OR " after the last field of this term.
                sSQL = sSQL.Substring(0, sSQL.Length - " OR ".Length)
                sSQL = sSQL & ") AND "
            Next
            ' Drops the final " AND " and wraps the whole filter in parentheses.
            sSQL = IIf(bIncludeWHERE, " WHERE ", "") & " (" & sSQL.Substring(0, sSQL.Length - " AND ".Length) & ")"
        End If

        Return sSQL
    End Function

End Module
