' Stores and fetches readers, doors, fingerprints and ID-scan license counts, and trims the server
' log table, through shared routines on one module that use the database named by g_sConn and
' typed by g_iConnType. Most routines open and close their own connection. Those with optional
' conn and trans parameters can instead run on a caller's connection and leave closing it to the
' caller. Registering a reader goes through SaveOrUpdateReaderCredentialAndGUID, which updates or
' inserts the reader row and, for the handheld wizard, calls FindOrCreateDoor and then links the
' reader to that door. Failures mostly come back as a ByRef sErr text with a False, Nothing or
' zero result rather than as exceptions.
Imports System.ServiceModel
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports System.Data.SQLite
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports System.Data.Common
Imports Newtonsoft.Json.Linq
Imports Ralvaria.RFID
Imports Ralvaria.Certificates
Imports Ralvaria.Encryption
Imports System.Net.Mail
Imports Ralvaria.Forms
Imports XPressReports.HelperFunctions

Partial Public Module modXpressEntry

	' system wide settings can be accessed from the settings class

	Public Sub SaveFingerPrint(sUserID As String, sTemplateType As String, sRawData As String, sTemplate As String, iFinger As Integer, Optional baFP() As Byte = Nothing, Optional baFPTemplate() As Byte = Nothing, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing)
		' The flag is True when the caller supplied a connection. In that case the method neither
		' opens nor closes it, so a caller's open connection and transaction stay usable after the
		' insert.
		Dim bWeOpenedConn As Boolean = conn IsNot Nothing
		Dim cmd10 As DbCommand = Nothing
		Try
			If Not bWeOpenedConn Then
				conn = NewDBConnection(g_sConn)
				conn.Open()
			End If
			cmd10 = NewDbCommand("", conn)
			If trans IsNot Nothing Then
				cmd10.Transaction = trans
			End If
			cmd10.CommandText = "INSERT INTO fingerprints (user_id, template, raw_data, template_type, finger, updated_at, created_at) VALUES (@user_id, @template, @raw_data, @template_type, @finger, @updated_at, @created_at)"
			' Callers that already hold the bytes can pass them directly. Otherwise the Base64
			' strings are decoded, and a malformed string throws into the catch, which shows a
			' message box and inserts nothing.
			If baFP Is Nothing Then
				baFP = Convert.FromBase64String(sRawData)
			End If

			If baFPTemplate Is Nothing Then
				baFPTemplate = Convert.FromBase64String(sTemplate)
			End If

			cmd10.Parameters.Add(NewDbParameter("@user_id", DbType.Int32))
			cmd10.Parameters.Add(NewDbParameter("@template", DbType.Binary))
			cmd10.Parameters.Add(NewDbParameter("@raw_data", DbType.Binary))
			cmd10.Parameters.Add(NewDbParameter("@template_type", DbType.Int32))
			cmd10.Parameters.Add(NewDbParameter("@finger", DbType.Int32))
			cmd10.Parameters.Add(NewDbParameter("@updated_at", DbType.DateTime))
			cmd10.Parameters.Add(NewDbParameter("@created_at", DbType.DateTime))

			' Val reads the leading numeric part of the text, so a non-numeric user id or template
			' type becomes 0 instead of throwing.
			cmd10.Parameters("@user_id").Value = CInt(Val(sUserID))
			cmd10.Parameters("@template").Value = baFPTemplate
			cmd10.Parameters("@raw_data").Value = baFP
			cmd10.Parameters("@template_type").Value = CInt(Val(sTemplateType))
			cmd10.Parameters("@finger").Value = iFinger
			cmd10.Parameters("@updated_at").Value = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert()
			' Each call to UtcNowForDBInsert is evaluated separately, so the two timestamps can
			' differ slightly.
			cmd10.Parameters("@created_at").Value = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert()
			cmd10.ExecuteNonQuery()
		Catch ex As Exception
			MsgBox("Error saving fingerprint to database: " & ex.Message)
		Finally
			If Not bWeOpenedConn Then
				CloseCmdAndConn(cmd10, conn)
			End If
		End Try
	End Sub
#Region "Fetching Functions"

	''' <summary>
	''' Returns Nothing when the query fails and an empty list when no door rows exist, so callers
	''' can tell the two cases apart. Soft-deleted doors are left out and the rest are ordered by
	''' name.
	''' </summary>
	Public Function GetAllDoors(ByRef serr As String) As List(Of DoorData)
		Dim dtDoorList As DataTable = GetDataTableBySQL("SELECT d.* FROM doors d " &
														" WHERE d.deleted_at IS NULL   ORDER by d.name ASC", Nothing, Nothing, serr)
		If dtDoorList IsNot Nothing Then dtDoorList.TableName = "doors"
		If dtDoorList Is Nothing Then
			Return Nothing
		Else
			Dim dlist As New List(Of DoorData)
			For Each rr As DataRow In dtDoorList.Rows
				dlist.Add(New DoorData(rr))
			Next
			Return dlist
		End If
	End Function

	Public Function GetAllReaderData(bExcludeServerReaders As Boolean, bHandheldsOnly As Boolean, Optional ByRef sErr As String = "") As List(Of ReaderData)
		' not handling doors, department or belts here at all.
		Dim targetFilter As String = ""
		' Each flag appends an AND clause, so the two filters combine. For example, both flags
		' True gives only non-server readers that have a non-empty guid.
		If bExcludeServerReaders Then targetFilter = " AND (server_reader=0) "

		If bHandheldsOnly Then targetFilter += " AND (guid IS NOT NULL and guid <> '') "

		' The LEFT JOIN keeps readers that have no RFID reader, because their rf.deleted_at is
		' NULL too. Only readers whose linked RFID reader is soft-deleted are dropped. The reader
		' id is also exposed as reader_id, ahead of r.*.
		Dim dtReaderList As DataTable = GetDataTableBySQL("SELECT r.name, r.id AS reader_id, rf.id AS rfid_id, rf.name AS rfid_name,reader_status.last_synced_at,
                            reader_status.last_sync_version, reader_status.last_ip_address, r.* FROM readers r LEFT JOIN reader_status on reader_status.id=r.id LEFT JOIN rfid_readers rf ON r.rfid_reader_id = rf.id WHERE r.deleted_at IS NULL AND rf.deleted_at IS NULL " & targetFilter & " ORDER by r.name asc", Nothing, Nothing, sErr)

		If dtReaderList IsNot Nothing Then dtReaderList.TableName = "readers"
		If dtReaderList Is Nothing Then
			Return Nothing
		Else
			Dim rlist As New List(Of ReaderData)
			For Each rr As DataRow In dtReaderList.Rows
				rlist.Add(New ReaderData(rr))
			Next
			Return rlist
		End If
	End Function

	''' <summary>
	''' Returns 0 when no ID-scan license is configured or the licensed count is zero or less.
	''' Otherwise it counts live readers holding either kind of ID-scan license, leaving out
	''' iReaderID when one is given.
	''' </summary>
	Public Function GetIDScanReaderCountData(Optional ByRef sErr As String = "", Optional iReaderID As Integer = -1) As Integer
		If String.IsNullOrEmpty(g_sIDScanLicense) Or g_iIDScanLicenseCount <= 0 Then
			Return 0
		End If

		Dim sqlCount As String = "SELECT count(*) as count FROM readers where deleted_at IS NULL AND ((id_scan_license IS NOT NULL AND id_scan_license <> '') OR (id_scan_mrz_license IS NOT NULL AND id_scan_mrz_license <> ''))"
		If iReaderID <> -1 Then
			sqlCount = sqlCount & " AND id != " & iReaderID
		End If
		Dim dt As DataTable = GetDataTableBySQL(sqlCount, Nothing, Nothing, sErr)
		If dt Is Nothing Then
			Return 0
		Else
			Dim iCount As Integer
			' count(*) returns a single row, so the loop assigns once. An empty table would leave
			' iCount at 0.
			For Each r As DataRow In dt.Rows
				iCount = r.Item("count")
			Next
			Return iCount
		End If
	End Function

	''' <summary>
	''' These getters only expose the global license values, and the sErr argument is never written.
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
#End Region

	' Good for tables with LAST (identity) ID Field
	' Return True or False if success/failure
	Public Function ReplaceRecord(lsFields As List(Of String), loData As List(Of Object), sTable As String, sConnString As String,
								  Optional ByRef iRowsAffected As Integer = 0,
								  Optional ByRef conn As DbConnection = Nothing,
								  Optional ByRef trans As DbTransaction = Nothing,
								  Optional ByRef sErr As String = "",
								  Optional bCloseConn As Boolean = True,
								  Optional ByRef iLastInsertedID As Integer = -1) As Boolean
		Dim cmd As DbCommand = Nothing
		Dim bWeOpenedConn As Boolean = False
		' Mismatched list lengths are rejected only when fields are given. An empty field list
		' gets past this check, then fails at the trailing-comma trim below, and the catch reports
		' it through sErr.
		If lsFields.Count <> loData.Count AndAlso lsFields.Count > 0 Then
			sErr = "Data to insert is no good."
			Return False
		End If
		Try
			' conn is ByRef, so a connection opened here is handed back to the caller. With
			' bCloseConn False, the caller can keep using it.
			If conn Is Nothing Then
				conn = NewDBConnection(sConnString)
				conn.Open()
			End If
			cmd = conn.CreateCommand
			If trans IsNot Nothing Then cmd.Transaction = trans

			Dim sInsertFields As String = ""
			Dim sInsertValues As String = ""

			For i As Integer = 0 To lsFields.Count - 1
				Dim sFieldName As String = lsFields(i)
				' A Nothing value is sent as DBNull so the column is written as SQL NULL.
				Dim oValue As Object = IIf(loData(i) Is Nothing, DBNull.Value, loData(i))
				sInsertFields &= sFieldName & ","
				sInsertValues &= "@" & sFieldName & ","
				AddNewDBParameter(cmd, "@" & sFieldName, oValue)
			Next
			' Drops the trailing comma left by the loop. For example, "name,guid," becomes
			' "name,guid".
			sInsertFields = sInsertFields.Substring(0, sInsertFields.Length - 1)
			sInsertValues = sInsertValues.Substring(0, sInsertValues.Length - 1)

			cmd.CommandText = "REPLACE INTO " & sTable & " (" & sInsertFields & ") VALUES (" & sInsertValues & ")"
			iRowsAffected = cmd.ExecuteNonQuery
			' The identity query runs on the same connection, so it reads the id produced by this
			' REPLACE and not one from another session.
			iLastInsertedID = ExecuteScalarQuery(SQL_LAST_INSERTED_IDENTITY(conn), sConnString, conn, Nothing)
		Catch ex As Exception
			sErr = "Database insert failed: " & ex.Message
		Finally
			If bCloseConn Then
				CloseCmdAndConn(cmd, conn)
			Else
				If cmd IsNot Nothing Then cmd.Dispose()
			End If
		End Try
		' Success depends only on the affected-row count, so a failed statement, which leaves the
		' count unchanged, returns False along with sErr.
		Return iRowsAffected > 0
	End Function

	Public Sub ApplyMaxLogSizes(iAge As Integer, iSize As Integer)
		' Both limits are optional: an age or size of zero or less skips that purge. SQLite uses
		' its own date and LIMIT syntax, while the other branch uses DATEADD and ROW_NUMBER.
		If g_iConnType = DB_TYPES.SQLITE Then
			If iAge > 0 Then
				AddToAppSpecificDatabaseLog("Deleting Server Logs by age = " & iAge, LOG_TYPE.DEBUG)
				Dim sSQL As String = "DELETE from server_logs WHERE created_at < datetime('now', '-" & iAge & " days')"
				Dim sErr As String = ""
				ExecuteNonQuery(sSQL, sErr)
			End If

			If iSize > 0 Then
				AddToAppSpecificDatabaseLog("Deleting Server Logs by size = " & iSize, LOG_TYPE.DEBUG)
				' SQLite accepts OFFSET only together with LIMIT, hence the very large LIMIT. With
				' iSize = 1000, the 1000 newest rows by created_at are kept and every older row is
				' deleted.
				Dim sql As String = "DELETE FROM server_logs WHERE id IN (select id from server_logs order by created_at DESC LIMIT 999999999 OFFSET " & iSize & ")"
				Dim sErr As String = ""
				ExecuteNonQuery(sql, sErr)
			End If
		Else
			If iAge > 0 Then
				Dim cmd_del_by_age As DbCommand = Nothing
				AddToAppSpecificDatabaseLog("Deleting Server Logs by age = " & iAge, LOG_TYPE.DEBUG)
				Dim conn As DbConnection = NewDBConnection(g_sConn)
				Try
					conn.Open()
					' The cutoff is local time minus iAge days. Unlike the SQLite branch, this one
					' sets a 600-second timeout for large deletes.
					cmd_del_by_age = NewDbCommand("DELETE from server_logs WHERE created_at < DATEADD(day, -" & iAge & ", '" & Format(Date.Now, "yyyy-MM-dd HH:mm:ss.FFF") & "')", conn)
					cmd_del_by_age.CommandTimeout = 600
					cmd_del_by_age.ExecuteNonQuery()
				Catch ex As Exception
					AddToAppSpecificDatabaseLog("Error  Deleting Server Logs by age = " & iAge & vbCrLf & modGeneral.GetExceptionText(ex), LOG_TYPE.ERROR)
				Finally
					If conn IsNot Nothing Then
						If conn.State = ConnectionState.Open Then conn.Close()
						conn.Dispose()
						conn = Nothing
					End If
					If cmd_del_by_age IsNot Nothing Then
						cmd_del_by_age.Dispose()
						cmd_del_by_age = Nothing
					End If
				End Try
				AddToAppSpecificDatabaseLog("Done Deleting Server Logs by age = " & iAge, LOG_TYPE.DEBUG)
			End If

			If iSize > 0 Then

				Dim cmd_del_by_size As DbCommand = Nothing
				AddToAppSpecificDatabaseLog("Deleting Server Logs by size = " & iSize, LOG_TYPE.DEBUG)
				Dim conn As DbConnection = NewDBConnection(g_sConn)
				Try
					conn.Open()
					' Finds the id ranked iSize among ids in descending order and deletes every
					' smaller id. With iSize = 1000, the 1000 highest ids stay. If there are fewer
					' rows than iSize, the subquery is NULL and nothing is deleted.
					cmd_del_by_size = NewDbCommand("DELETE FROM server_logs where id < (SELECT id FROM (SELECT (ROW_NUMBER() OVER (ORDER BY id DESC)) AS RowNum, id FROM server_logs) as T WHERE T.RowNum=" & iSize & ")", conn)
					cmd_del_by_size.CommandTimeout = 600
					cmd_del_by_size.ExecuteNonQuery()
				Catch ex As Exception
					AddToAppSpecificDatabaseLog("Error  Deleting Server Logs by age = " & iAge & vbCrLf & modGeneral.GetExceptionText(ex), LOG_TYPE.ERROR)
				Finally
					If conn IsNot Nothing Then
						If conn.State = ConnectionState.Open Then conn.Close()
						conn.Dispose()
						conn = Nothing
					End If
					If cmd_del_by_size IsNot Nothing Then
						cmd_del_by_size.Dispose()
						cmd_del_by_size = Nothing
					End If
				End Try
			End If

		End If
	End Sub


	Public Function ClearReaderCredential(iReaderID As Integer, ByRef sErr As String) As Boolean
		' Only -1 is rejected. Any other id runs the update, and an id with no matching row
		' returns False.
		If iReaderID = -1 Then
			sErr = "Invalid Input Data.  Reader_id: " & iReaderID
			Return False
		End If
		Dim sSQLDelete As String = "UPDATE readers set credential = '' WHERE id=" & iReaderID

		Dim iNumRowsDeleted As Integer = ExecuteNonQuery(sSQLDelete, sErr)
		Return iNumRowsDeleted > 0
	End Function


	Public Function SaveOrUpdateReaderCredentialAndGUID(ByRef iReaderID As Integer, sCred As String, sGUID As String, sName As String, bHandheldWizard As Boolean, ByRef sErr As String) As Boolean
		Dim bSuccess As Boolean = False
		Dim sSQL As String = ""
		Dim conn As DbConnection = Nothing
		Dim trans As DbTransaction = Nothing
		Dim params As New List(Of DbParameter)
		' iReaderID is ByRef. On the insert path it is the final argument to InsertRecord, the
		' position where ReplaceRecord returns the new identity.
		params.Add(NewDbParameter("@id", DbType.Int32, iReaderID, g_iConnType))
		Try
			conn = NewDBConnection(g_sConn)
			conn.Open()
			' trans stays Nothing throughout, so these statements share one connection but are not
			' wrapped in a transaction.
			Dim dRows As DataRowCollection = GetDataRowsBySQL("SELECT * FROM readers where id = @id", params, conn, trans)
			Dim fields As List(Of String)
			Dim values As List(Of Object)
			fields = New List(Of String)
			values = New List(Of Object)
			fields.Add("name")
			values.Add(sName)
			fields.Add("guid")
			values.Add(sGUID)
			fields.Add("credential")
			' An empty credential is stored as a null value instead of an empty string.
			If sCred = "" Then
				values.Add(Nothing)
			Else
				values.Add(sCred)
			End If

			fields.Add("updated_at")
			values.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert())
			fields.Add("deleted_at")
			' Clearing deleted_at on save brings a soft-deleted reader back into the lists above.
			values.Add(DBNull.Value)

			If dRows.Count > 0 Then
				Dim sWhereUpdate As String = "WHERE id = " & iReaderID
				' Passing False for bCloseConn keeps the shared connection open for the door step
				' below. The Finally block closes it.
				If UpdateRecord(fields, values, "readers", g_sConn, sWhereUpdate, 0, conn, trans, sErr, False) Then
					bSuccess = True
				Else
					bSuccess = False
				End If
			Else
				Dim iProfileID As Integer = -1
				' A positive profile id from the handheld setup settings wins. Otherwise the
				' "Default" reader profile is looked up by name.
				If g_Settings.HandheldSetupReaderProfileID > 0 Then
					iProfileID = g_Settings.HandheldSetupReaderProfileID
				Else
					iProfileID = GetIDFromField("Default", "reader_profiles", "name", 1, False, conn, trans, False)
				End If
				fields.Add("profile_id")
				values.Add(iProfileID)
				fields.Add("created_at")
				values.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert())
				If InsertRecord(fields, values, "readers", g_sConn, 0, conn, trans, sErr, False, iReaderID) Then
					bSuccess = True
				Else
					bSuccess = False
				End If
			End If

			If bHandheldWizard Then
				If bSuccess AndAlso g_Settings.HandheldSetupAutoCreateDoors Then
					' create door if not exists
					Dim iDoorID As Integer = FindOrCreateDoor(sName & " Door")
					If iDoorID = -1 Then
						bSuccess = False
						sErr = "Save Reader Credential : door could not be created: " & sName & " Door"
					Else
						Dim sSQLUpdate As String = "UPDATE readers set updated_at=NOW(), door_id=" & iDoorID & " WHERE id=" & iReaderID
						' The update's result is not checked, so bSuccess stays True even if no
						' row changes. Only sErr may reflect a failure.
						ExecuteNonQuery(sSQLUpdate, sErr, conn, trans)
					End If

				End If

			End If
		Catch ex As Exception
			bSuccess = False
			sErr = "Save Reader Credential : " & ex.Message & " : " & sSQL

		Finally
			If conn IsNot Nothing Then
				If conn.State = ConnectionState.Open Then conn.Close()
				conn.Dispose()
				conn = Nothing
			End If

		End Try

		Return bSuccess

	End Function

	Public Function FindOrCreateDoor(sDoorName As String) As Integer
		Dim iDoorID As Integer = -1

		Dim params As New List(Of DbParameter)
		params.Add(NewDbParameter("@name", DbType.String, sDoorName))

		' The lookup includes soft-deleted doors so an old door with the same name is revived
		' instead of duplicated. If several rows match, the first one is used.
		Dim dRows As DataRowCollection = GetDataRowsBySQL("SELECT * FROM doors where name =@name", params)
		If dRows IsNot Nothing AndAlso dRows.Count > 0 Then
			iDoorID = NullToInteger(dRows(0)("id"))
			If dRows(0)("deleted_at") IsNot DBNull.Value Then
				Dim sql As String = "update doors set updated_at=NOW(), deleted_at=NULL WHERE id=" & iDoorID
				Dim sErr As String = ""
				ExecuteNonQuery(sql, sErr)
			End If
		Else
			' create door
			Dim doorfields As New List(Of String)
			Dim doorvalues As New List(Of Object)
			doorfields.Add("name")
			doorvalues.Add(sDoorName)
			' picking any outside and any inside zone. The door creation wizard can be used to edit these properly.
			Dim iOutsideZoneID As Integer = ExecuteScalarQuery("SELECT id from zones where zone_outside <> 0 and deleted_at IS NULL LIMIT 1")
			' A zero result from the scalar query is mapped to -1, so each zone column gets -1
			' when no matching zone exists.
			If iOutsideZoneID = 0 Then iOutsideZoneID = -1
			Dim iInsideZoneID As Integer = ExecuteScalarQuery("SELECT id from zones where zone_outside = 0 and deleted_at IS NULL LIMIT 1")
			If iInsideZoneID = 0 Then iInsideZoneID = -1
			doorfields.Add("zone_1_id")
			doorvalues.Add(iOutsideZoneID)
			doorfields.Add("zone_2_id")
			doorvalues.Add(iInsideZoneID)

			doorfields.Add("created_at")
			doorvalues.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert())

			doorfields.Add("updated_at")
			doorvalues.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert())

			' iDoorID is the slot that receives the new identity. A failed insert forces -1, which
			' callers treat as failure.
			If Not InsertRecord(doorfields, doorvalues, "doors", g_sConn, 0, Nothing, Nothing, "", True, iDoorID) Then
				iDoorID = -1
			End If
		End If
		Return iDoorID
	End Function

	Public Function ClearAllReaderCredentials(ByRef sErr As String) As Boolean
		Dim bSuccess As Boolean = False
		Dim sSQL As String = ""
		Try

			sSQL = "UPDATE readers SET credential='', updated_at = NOW();"
			Dim iAffected As Integer = ExecuteNonQuery(sSQL, sErr)
			' Zero affected rows still counts as success. On success, sErr carries an
			' informational message rather than an error.
			If iAffected >= 0 Then
				sErr = "Credentials Cleared: " & sSQL
				bSuccess = True
			Else
				sErr = "SQL did not clear credentials: " & sSQL
				bSuccess = False
			End If

		Catch ex As Exception
			bSuccess = False
			sErr = "Clear All Reader Credentials : " & ex.Message & " : " & vbCrLf & sSQL

		End Try

		Return bSuccess
	End Function

	Public Function CreateSqlWHERE(sFields As List(Of String), sSearchTerm As String, Optional bIncludeWHERE As Boolean = True) As String
		' convert the user's search term into a where clause
		Dim sqlWHERE As String = ""
		If sSearchTerm <> "" Then
			' Split with no delimiter breaks on single spaces, so two spaces in a row give an
			' empty term whose LIKE '%%' matches any non-null value.
			Dim searchTerm() As String = Split(sSearchTerm)
			Dim term As String
			For i As Integer = 0 To searchTerm.Length - 1
				sqlWHERE &= "("
				term = searchTerm(i)
				For Each sField As String In sFields
					' Single quotes are doubled so a term cannot close the literal, and backslashes
					' are matched with the single-character wildcard '_'.
					sqlWHERE &= sField & " LIKE '%" & term.Replace("\", "_").Replace("'", "''") & "%' OR "
				Next
				' strip last Set of "OR "  replace with close paren
				sqlWHERE = sqlWHERE.Substring(0, sqlWHERE.Length - " OR ".Length) & ") AND "
			Next
			' Fields are ORed within each term and terms are ANDed. With fields name and email and
			' the search "jo sm", the result is " WHERE  ((name LIKE '%jo%' OR email LIKE '%jo%')
			' AND (name LIKE '%sm%' OR email LIKE '%sm%'))". An empty search term returns an empty
			' string.
			sqlWHERE = IIf(bIncludeWHERE, " WHERE ", "") & " (" & sqlWHERE.Substring(0, sqlWHERE.Length - " AND ".Length) & ")"
		End If
		Return sqlWHERE
	End Function
End Module
