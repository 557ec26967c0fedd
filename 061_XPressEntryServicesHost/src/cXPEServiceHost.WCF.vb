' Implements the WCF-facing operations of the service host: creating or updating guest users with
' their badges, pictures, fingerprints and group link, adding visitors, creating readers and
' doors, and fetching or counting data objects by id or external id. It also forwards HTTP-cache
' maintenance calls. Generic saves go through UpdateOrCreateDataObject, which checks the license
' and edit permission, saves through UpdateOrCreate2, then refreshes cached versions, raises
' change callbacks and queues data-manager activity. AddVisitorToUser and CreateReader build on
' that method. CreateOrUpdateGuestUser writes rows itself and hands its optional connection and
' transaction to the queries it runs, so the steps can share one transaction.
Imports System.ServiceModel
Imports Ralvaria.Cancellation
Imports Ralvaria.Utilities
Imports Ralvaria.ScheduleTimer
Imports Ralvaria.DatabaseSync
Imports XPressEntry
Imports System.Web
Imports Ralvaria.Models
Imports Models = Ralvaria.Models
Imports System.Web.Script.Serialization
Imports System.Drawing
Imports Twilio.TwiML.Voice
Imports System.IO
Imports System.Text
Imports DataManagerBase
Imports Ralvaria.RFID
Imports XPressReports
Imports Microsoft.Diagnostics
Imports QRCoder
Imports System.ServiceModel.Dispatcher
Imports System.ServiceModel.Description
Imports System.Text.RegularExpressions
Imports System.Security.AccessControl
Imports XPressEntryServicesHost.modXpressEntry
Imports XPressEntryServicesHost.modDatabaseAccess
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports Ralvaria.Encryption
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Web
Imports System.Management
Imports System.Windows.Forms
Imports Ralvaria.Forms
Imports BCrypt.Net
Imports Ralvaria.Alerts.modModels
Imports Ralvaria.Alerts
Imports System.Web.UI.WebControls
Imports Ralvaria.Controls
Imports System.Text.RegularExpressions.Regex

Partial Public Class cXPEServiceHost

	''' <summary>
	''' Create or update guest user called directly from WCF or web service.
	''' </summary>
	''' <param name="bNewRecord"></param>
	''' <param name="iUserID"></param>
	''' <param name="sFirst"></param>
	''' <param name="sLast"></param>
	''' <param name="sMiddle"></param>
	''' <param name="sProfileID"></param>
	''' <param name="sGroupID"></param>
	''' <param name="sCompanyID"></param>
	''' <param name="sBadgeNo"></param>
	''' <param name="sAlternateBadgeNo"></param>
	''' <param name="sEmployeeNo"></param>
	''' <param name="sB64Pic"></param>
	''' <param name="sIDImage"></param>
	''' <param name="sErr"></param>
	''' <param name="conn"></param>
	''' <param name="trans"></param>
	''' <returns></returns>
	Public Function CreateOrUpdateGuestUser(
	ByVal bNewRecord As Boolean,
	ByRef iUserID As Integer,
  ByVal sFirst As String, ByVal sLast As String, ByVal sMiddle As String,
	ByVal sProfileID As String, ByVal sGroupID As String, ByVal sCompanyID As String, ByVal sBadgeNo As String,
	ByVal sAlternateBadgeNo As String, ByVal sEmployeeNo As String, ByVal sB64Pic As String, ByVal sIDImage As String,
	ByRef sErr As String,
	ByVal salutation As String,
	ByVal gender As String,
	ByVal title As String,
	ByVal email As String,
	ByVal address1 As String,
	ByVal address2 As String,
	ByVal city As String,
	ByVal state As String,
	ByVal zip As String,
	ByVal telephone1 As String,
	ByVal telephone2 As String,
	ByVal badge_type As String,
	ByVal company_name As String,
	ByVal raw_scan As String,
	TemplateType As String, FP1Template As String, FP2Template As String, FP1Image As String, FP2Image As String,
	is_visitor As Boolean, host_id As Integer, sStartDate As String, sEndDate As String, nda_signed As Boolean,
	Optional ByVal conn As Common.DbConnection = Nothing,
	Optional ByVal trans As Common.DbTransaction = Nothing,
	Optional ByRef iBadgeID As Integer = -1,
	Optional ByRef iAlternateBadgeID As Integer = -1
	) As Boolean Implements IXPressEntryAPI.CreateOrUpdateGuestUser
		' The same column and value lists serve both the insert and the update below, so the two
		' lists must stay index-aligned: each column name is added together with its value on the
		' same line.
		Dim sColumns As New List(Of String)
		Dim oValues As New List(Of Object)
		sColumns.Add("first_name") : oValues.Add(sFirst.Trim)
		sColumns.Add("last_name") : oValues.Add(sLast.Trim)
		sColumns.Add("mi") : oValues.Add(sMiddle.Trim)
		sColumns.Add("company_id") : oValues.Add(sCompanyID)

		sColumns.Add("employee_no") : oValues.Add(sEmployeeNo)
		sColumns.Add("email") : oValues.Add(email)
		sColumns.Add("telephone") : oValues.Add(telephone2)
		sColumns.Add("user_profile_id") : oValues.Add(sProfileID)
		' When no login is active (LoginID is -1), an empty string is stored instead of an id.
		' Because the same list is used for updates, created_by and created_at are written on
		' updates too.
		sColumns.Add("updated_by") : oValues.Add(IIf(LoggedInUser.LoginID <> -1, LoggedInUser.LoginID, ""))
		sColumns.Add("created_by") : oValues.Add(IIf(LoggedInUser.LoginID <> -1, LoggedInUser.LoginID, ""))
		sColumns.Add("salutation") : oValues.Add(salutation.Trim)
		sColumns.Add("gender") : oValues.Add(gender.Trim)
		sColumns.Add("title") : oValues.Add(title.Trim)
		sColumns.Add("raw_scan") : oValues.Add(raw_scan.Trim)

		sColumns.Add("is_visitor") : oValues.Add(is_visitor)
		sColumns.Add("host_id") : oValues.Add(host_id)
		sColumns.Add("start_date") : oValues.Add(sStartDate)
		sColumns.Add("end_date") : oValues.Add(sEndDate)
		sColumns.Add("nda_signed") : oValues.Add(nda_signed)
		sColumns.Add("address_line_1") : oValues.Add(address1)
		sColumns.Add("address_line_2") : oValues.Add(address2)
		sColumns.Add("address_city") : oValues.Add(city)
		sColumns.Add("state") : oValues.Add(state)
		sColumns.Add("address_zip") : oValues.Add(zip)

		sColumns.Add("updated_at") : oValues.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert())
		sColumns.Add("created_at") : oValues.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert())
		Dim bOK As Boolean = False

		Dim iPictureID As Integer = -1
		' If() turns a Nothing badge number into "", and doubling each single quote keeps an
		' apostrophe inside the quoted SQL literal used in the badge queries below.
		Dim sBadgeNoSql As String = If(sBadgeNo, "").Replace("'", "''")
		Dim sAlternateBadgeNoSql As String = If(sAlternateBadgeNo, "").Replace("'", "''")
		' The duplicate-badge check runs only for new records. An update of an existing user skips
		' it and goes straight to UpdateRecord keyed on iUserID.
		If bNewRecord = True Then
			'check for duplicate badge number
			If DoRecordsExist("SELECT id FROM badges WHERE badge_no='" & sBadgeNoSql & "' AND deleted_at IS NULL", Nothing, conn, trans, sErr) Then
				sErr = "Duplicate Badge Number"
				AddToAppSpecificDatabaseLog("Attempted to enroll duplicate badge-" & sBadgeNo, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.SERVICE)
				bOK = False
			Else
				' Every later step keys on iUserID, so after this call it must hold the id of the
				' inserted users row.
				bOK = InsertRecord(sColumns, oValues, "users", g_sConn, , conn, trans, sErr, , iUserID)
			End If
		Else
			bOK = UpdateRecord(sColumns, oValues, "users", g_sConn, "WHERE id=" & iUserID,, conn, trans, sErr)
		End If

		If bOK Then
			'update the badge #
			Dim Q As String
			Dim ret As Integer
			' Upsert of the primary badge. The UPDATE revives a soft-deleted badge row for this
			' user. Only when it touches 0 rows is a new row inserted. Example: badge "A12" once
			' deleted for user 7 gives ret = 1 and no insert, so iBadgeID keeps the caller's
			' value.
			If sBadgeNo <> "" Then
				Q = "UPDATE badges set updated_at=NOW(), deleted_at=NULL WHERE badge_no='" & sBadgeNoSql & "' AND user_id=" & iUserID
				Dim sERS As String = ""
				' The UPDATE's error goes to a throwaway string so it cannot overwrite sErr. A
				' 0-row result is expected and is not an error here.
				ret = ExecuteNonQuery(Q, sERS, conn, trans)
				If ret = 0 Then
					'update did not change. so record did not exist
					Q = "INSERT INTO badges (updated_at,deleted_at,badge_no,user_id) VALUES(NOW(), NULL,'" & sBadgeNoSql & "'," & iUserID & ")"

					bOK = ExecuteNonQuery(Q, sErr, conn, trans) > 0
					If bOK Then
						' The new badge id is taken as the highest id in badges, read on the same
						' connection and transaction as the insert.
						iBadgeID = GetMaxIdFromTable("badges", conn, trans, sErr)
					End If
				End If
			End If

			' Same update-then-insert pattern as the primary badge, reporting the inserted row
			' through iAlternateBadgeID.
			If sAlternateBadgeNo <> "" Then
				Q = "UPDATE badges set updated_at=NOW(), deleted_at=NULL WHERE badge_no='" & sAlternateBadgeNoSql & "' AND user_id=" & iUserID
				Dim sERS As String = ""
				ret = ExecuteNonQuery(Q, sERS, conn, trans)
				If ret = 0 Then
					'update did not change. so record did not exist
					Q = "INSERT INTO badges (updated_at,deleted_at,badge_no,user_id) VALUES(NOW(), NULL,'" & sAlternateBadgeNoSql & "'," & iUserID & ")"
					bOK = ExecuteNonQuery(Q, sErr, conn, trans) > 0
					If bOK Then
						iAlternateBadgeID = GetMaxIdFromTable("badges", conn, trans, sErr)
					End If
				End If
			End If

			'update the picture
			If sB64Pic <> "" Then
				'upload the picture
				Dim bImageData() As Byte = System.Convert.FromBase64String(sB64Pic)
				'update the picture
				modXpressEntry.StoreImageInDB(bImageData, iUserID, iPictureID, , sErr, conn, trans)
			End If

			'save the first fingerprint
			If FP1Template <> "" Then
				' TemplateType applies to both fingerprints. Slot 1 and slot 2 are saved
				' independently, each only when its template string is non-empty.
				SaveFingerPrint(iUserID, TemplateType, FP1Image, FP1Template, 1, conn:=conn, trans:=trans)
			End If
			If FP2Template <> "" Then
				SaveFingerPrint(iUserID, TemplateType, FP2Image, FP2Template, 2, conn:=conn, trans:=trans)
			End If
			'delete any more than 2
			Q = "UPDATE fingerprints SET deleted_at = NOW(), updated_at = NOW() WHERE user_id=" & iUserID & " AND deleted_at IS NULL AND id NOT IN (SELECT id FROM fingerprints WHERE user_id=" & iUserID & " ORDER BY created_at DESC LIMIT 2)"
			' The result and error of the trim are discarded.
			Dim sERR2 As String = "" : ExecuteNonQuery(Q, sERR2, conn, trans)

			'update the ID image
			If sIDImage <> "" Then
				' Convert.FromBase64String throws a FormatException on text that is not valid
				' Base64. The main photo above is decoded the same way.
				Dim bImageData() As Byte = System.Convert.FromBase64String(sIDImage)
				SetUserImageField(bImageData, iUserID, "id_image",, conn, trans)
			End If


			'add to group
			Dim iGroupBoxID As Integer = -1
			If sGroupID <> "" Then
				Dim iGroupID As Integer = -1
				' A group id that is not an integer is skipped without logging, leaving
				' iGroupBoxID at -1.
				If Integer.TryParse(sGroupID, iGroupID) Then
					Dim groups As New List(Of Integer)
					groups.Add(iGroupID)
					Q = "INSERT INTO groups_users (created_at, updated_at, user_id, group_id) VALUES(NOW(),NOW()," & iUserID & ",'" & iGroupID & "')"

					' A failed group insert is logged, but processing continues and the return
					' value is unaffected.
					If ExecuteNonQuery(Q, sErr, conn, trans) <= 0 Then
						AddToAppSpecificDatabaseLog("Error when adding guest user group:" & sErr, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.SERVICE)
					End If
					' The groups_users row id is read as the last inserted identity on this
					' connection, right after the insert. This read happens even when the insert
					' failed.
					iGroupBoxID = ExecuteScalarQuery(modDatabase.SQL_LAST_INSERTED_IDENTITY(conn), "", conn, trans, sErr)
				End If
			End If

			' One activity is queued per touched row type. Ids of steps that did not run stay at
			' -1, or at the caller's value for the badge id.
			If g_ExternalDataManager IsNot Nothing Then
				'here trigger updates
				g_ExternalDataManager.InsertActivityForDataManagers(iUserID, Models.modXPEModelDataTypes.ActivityType.USER_ROW_UPDATE, Nothing, conn, trans)
				g_ExternalDataManager.InsertActivityForDataManagers(iBadgeID, Models.modXPEModelDataTypes.ActivityType.BADGE_ROW_UPDATE, Nothing, conn, trans)
				g_ExternalDataManager.InsertActivityForDataManagers(iGroupBoxID, Models.modXPEModelDataTypes.ActivityType.GROUP_USER_ROW_UPDATE, Nothing, conn, trans)
				g_ExternalDataManager.InsertActivityForDataManagers(iPictureID, Models.modXPEModelDataTypes.ActivityType.PICTURE_ROW_UPDATE, Nothing, conn, trans)
			End If

			' Reached whenever the user row was saved. Outcomes of the badge, picture, fingerprint
			' and group steps do not change this result.
			Return True
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' Add a visitor to a user
	''' </summary>
	''' <param name="iUserID"></param>
	''' <param name="sFirstName"></param>
	''' <param name="sLastName"></param>
	''' <param name="iBadgeID"></param>
	''' <param name="v"></param>
	''' <param name="sErr"></param>
	''' <returns></returns>
	Function AddVisitorToUser(ByVal iUserID As Integer, ByVal sFirstName As String, ByVal sLastName As String, iBadgeID As Integer, ByRef v As VisitorData, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.AddVisitorToUser
		WriteLog("AddVisitorToUser: iUser: " & iUserID & ": " & sLastName & "," & sFirstName, Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)
		Dim bJobDone As Boolean = False
		' Both ids must be positive. Or evaluates both comparisons, and either failing rejects the
		' call before anything is written.
		If iUserID <= 0 Or iBadgeID <= 0 Then
			sErr = "Invalid Parameter"
			Return False
		Else
			' v is replaced with a fresh VisitorData whose visit window runs from the current
			' local time to 24 hours later, hosted by iUserID.
			v = New VisitorData
			v.first_name = sFirstName
			v.last_name = sLastName
			v.start_date = Now
			v.end_date = Now.AddHours(24)
			v.host_id = iUserID
			'create the guest user
			bJobDone = UpdateOrCreateDataObject(v, sErr)
			Dim iVisitorID As Integer = -1
			If v IsNot Nothing Then
				iVisitorID = v.id
			End If

			' The badge is only linked when the visitor save succeeded and produced a positive id.
			' Otherwise the save result is returned as is.
			If bJobDone And iVisitorID > 0 Then
				bJobDone = SetTempBadgeToUser(iVisitorID, iBadgeID, sErr)
			End If
			Return bJobDone
		End If
	End Function

	''' <summary>
	''' Function to create a reader. 
	''' Now WCF and HTTP API both call this one
	''' </summary>
	''' <param name="rdr"></param>
	''' <param name="bCreateDoor"></param>
	''' <param name="iReaderID"></param>
	''' <param name="sErr"></param>
	''' <returns></returns>
	Function CreateReader(rdr As ReaderData, bCreateDoor As Boolean, ByRef iReaderID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.CreateReader
		Dim bRet As Boolean = False

		'create the credential
		Dim iHashMode As Integer = 0
		' Four random bytes become an unsigned 32-bit number whose decimal text seeds CreateSalt
		' in hash mode 0, producing the reader's credential.
		Dim rndBytes(3) As Byte
		Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
			rng.GetBytes(rndBytes)
		End Using
		Dim sSalt As String = modDatabaseXPE.CreateSalt(iHashMode, BitConverter.ToUInt32(rndBytes, 0).ToString)
		' Saving the reader first gives it an id, which the credential and door updates below use
		' in their WHERE clauses.
		bRet = UpdateOrCreateDataObject(rdr, sErr)
		If bRet Then iReaderID = rdr.id

		'update the credential
		Dim params = New List(Of Common.DbParameter) From {
			NewDbParameter("credential", DbType.String, sSalt)
		}
		' The credential is passed as the @credential parameter. The id is concatenated into the
		' SQL, and this update runs whatever the save returned.
		Dim sqlCreateID As String = "update readers set updated_at=NOW(), credential=@credential where id=" & rdr.id
		ExecuteNonQuery(sqlCreateID, params, sErr,
								conn:=Nothing, trans:=Nothing)

		' The door is found or created by the name "<reader name> Door". A result of -1 marks the
		' call as failed with a message naming that door.
		If bCreateDoor Then
			'create the reader and door
			Dim iDoorID As Integer = modXpressEntry.FindOrCreateDoor(rdr.name & " Door")
			If iDoorID = -1 Then
				bRet = False
				sErr = "Create Reader : door could not be created: " & rdr.name & " Door"
			Else
				sqlCreateID = "UPDATE readers set updated_at=NOW(), door_id=" & iDoorID & " WHERE id=" & iReaderID
				Dim sDoorErr As String = ""
				' The door-link update's error is kept in a local string, so it does not change
				' bRet or sErr.
				ExecuteNonQuery(sqlCreateID, sDoorErr)
			End If
		End If

		Return bRet
	End Function

	''' <summary>
	''' Find or create a door
	''' </summary>
	''' <param name="sName"></param>
	''' <param name="sErr"></param>
	''' <returns></returns>
	Function FindOrCreateDoor(sName As String, sErr As String) As DoorData Implements IXPressEntryAPI.FindOrCreateDoor
		' The permission check runs with no target object. sErr is passed by value here, so its
		' messages do not reach the WCF caller.
		If CanLoginEditData(sErr, Nothing) = False Then
			Return Nothing
		End If

		Dim iDoorID As Integer = modXpressEntry.FindOrCreateDoor(sName)
		' The door row is re-read by id so the full record, not just the id, is returned. An empty
		' result returns Nothing.
		Dim dt = modDatabase.GetDataRowsBySQL("SELECT * FROM doors where id=" & iDoorID, Nothing, Nothing, sErr)
		If dt Is Nothing = False AndAlso dt.Count > 0 Then
			Return New DoorData(dt(0))
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' This one method serves both the callback and the API contract.
	''' </summary>
	Sub ClearHTTPServiceCache() Implements IXPressEntryAPICallbacks.ClearHTTPServiceCache, IXPressEntryAPI.ClearHTTPServiceCache
		WriteLog("Clearing HTTP Service Cache", Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)
		XPressEntryHTTPAPI.ClearHttpServiceCache()
	End Sub

	Sub DumpHTTPServiceCache(sTable As String) Implements IXPressEntryAPICallbacks.DumpHTTPServiceCache, IXPressEntryAPI.DumpHTTPServiceCache
		WriteLog("Dumping HTTP Service Cache", Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)
		XPressEntryHTTPAPI.DumpHTTPServiceCache(sTable)
	End Sub


	''' <summary>
	''' Only the log wording depends on bEnabled. The table name, level and flag are passed through
	''' unchanged.
	''' </summary>
	Sub SetDebugHTTPCacheForTable(sTable As String, iLevel As Integer, bEnabled As Boolean) Implements IXPressEntryAPICallbacks.SetDebugHTTPCacheForTable, IXPressEntryAPI.SetDebugHTTPCacheForTable
		If bEnabled Then
			WriteLog("Setting DEBUG for HTTP Service Cache table " & sTable & " ", Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)
		Else
			WriteLog("Clearing DEBUG for HTTP Service Cache table " & sTable & " ", Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)
		End If

		XPressEntryHTTPAPI.SetDebugHTTPCacheForTable(sTable, iLevel, bEnabled)
	End Sub

	''' <summary>
	''' When unlicensed, Return Nothing from an Integer function yields 0, with sErr set to explain
	''' it.
	''' </summary>
	Private Function IXPressEntryAPI_GetDataObjectCount(tName As Models.modXPEModelDataTypes.ApplicationDataTypes, sField As String, sFilters As String, ByRef sErr As String) As Integer Implements XPressEntry.IXPressEntryAPI.GetDataObjectCount
		WriteLog("IXPressEntryAPI_FindDataObjectCount: " & tName.ToString & " filters: " & NullToString(sFilters, ""), Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)
		If g_bLicenseValid = False Then
			sErr = "Service Not Licensed"
			Return Nothing
		End If
		Return GetCount(BaseData.GetTypeFromApplicationDataType(tName), sField, sFilters, sErr)
	End Function

	''' <summary>
	''' Zones need an additional field mapping to load. For the users-last-zone type, the id filter
	''' names users.id explicitly.
	''' </summary>
	Private Function GetDataObjectInternal(t As Models.modXPEModelDataTypes.ApplicationDataTypes, iXPressEntryID As Integer, ByRef sErr As String, Optional ByVal conn As Common.DbConnection = Nothing, Optional ByVal trans As Common.DbTransaction = Nothing) As Object
		Dim fmap As AdditionalFieldMapping = Nothing
		If t = Models.modXPEModelDataTypes.ApplicationDataTypes.xpe_zones Then
			fmap = GetZonesAdditionalFieldMapping()
		End If
		Dim WHERE = "WHERE id=" & iXPressEntryID
		If t = Models.modXPEModelDataTypes.ApplicationDataTypes.xpe_users_last_zone Then
			WHERE = "WHERE users.id=" & iXPressEntryID
		End If
		Dim sql As List(Of BaseData) = GetList(BaseData.GetTypeFromApplicationDataType(t), WHERE, "", sErr, -1, -1, fmap, conn, trans)
		' Only a single match counts. Zero rows, several rows or a failed query (Nothing) all
		' return Nothing.
		If sql IsNot Nothing AndAlso sql.Count = 1 Then
			Return sql.Item(0)
		End If
		Return Nothing
	End Function

	Function GetDataObjectByExternalID(t As Models.modXPEModelDataTypes.ApplicationDataTypes, sExternalID As String, ByRef sErr As String) As Models.BaseData Implements IXPressEntryCommonAPI.GetDataObjectByExternalID
		WriteLog("GetDataObjectByExternalID: " & t.ToString & " external_id: " & NullToString(sExternalID, ""), Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)
		If g_bLicenseValid = False Then
			sErr = "Service Not Licensed"
			Return Nothing
		End If
		Dim fmap As AdditionalFieldMapping = Nothing
		If t = Models.modXPEModelDataTypes.ApplicationDataTypes.xpe_zones Then
			fmap = GetZonesAdditionalFieldMapping()
		End If
		' A Nothing external id becomes "", and doubled single quotes keep it inside the quoted
		' SQL literal.
		Dim sExternalIDSql As String = NullToString(sExternalID, "").Replace("'", "''")
		Dim WHERE = "WHERE external_id='" & sExternalIDSql & "'"
		If t = Models.modXPEModelDataTypes.ApplicationDataTypes.xpe_users_last_zone Then
			WHERE = "WHERE users.external_id='" & sExternalIDSql & "'"
		End If

		' Uses the same single-match rule as the lookup by id, but without a caller-supplied
		' connection or transaction.
		Dim sql As List(Of BaseData) = GetList(BaseData.GetTypeFromApplicationDataType(t), WHERE, "", sErr, -1, -1, fmap)
		If sql IsNot Nothing AndAlso sql.Count = 1 Then
			Return sql.Item(0)
		End If
		Return Nothing
	End Function

	''' <summary>
	''' External API WCF Function to update or create a reader or other data object.
	''' </summary>
	''' <param name="o">Populated Business Object e.g. ReaderData, SiteData</param>
	''' <param name="sErr">Out of band for return of error messages</param>
	''' <returns>False on failure</returns>
	Function UpdateOrCreateDataObject(ByRef o As Models.BaseData, ByRef sErr As String) As Boolean Implements IXPressEntryCommonAPI.UpdateOrCreateDataObject
		' A Nothing object is logged and rejected before the license check, leaving sErr
		' untouched.
		If o Is Nothing Then
			WriteLog("ERROR SAVING. EMPTY INPUT OBJECT ", Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.API)
			Return False
		End If
		WriteLog("UpdateOrCreateDataObject: " & o.GetType.ToString & " id: " & o.id & " external_id: " & NullToString(o.external_id, ""), Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)

		Dim bRet As Boolean = False
		If g_bLicenseValid Then
			'update the object and, if a new object, get the new ID
			Dim iNewID As Integer = -1

			'check this user is in one of the user_profile_groups
			If CanLoginEditData(sErr, o) = False Then
				ShowErrorMessage(sErr)
				Return False
			End If

			Dim bReaderDoorChanged As Boolean = False

			' The old door_id is read before the save overwrites it, so a door change on an
			' existing reader can be detected. New readers (id <= 0) never count as changed.
			If TypeOf o Is ReaderData AndAlso o.id > 0 Then
				Dim iOldDoor As Integer = -1
				iOldDoor = modDatabase.ExecuteScalarQuery("SELECT door_id from readers where id=" & o.id, "", Nothing, Nothing, "")
				bReaderDoorChanged = (CType(o, ReaderData).door_id <> iOldDoor)
			End If

			bRet = UpdateOrCreate2(o, sErr, iNewID)

			If bRet Then
				' For a new object the id comes back through iNewID and is written into o, which
				' the caller sees because o is ByRef.
				If o.id <= 0 Then o.id = iNewID
				UpdateCachedVersionsResponse()
				' UserLastZoneData changes go to RecordsAddedOrUpdatedHandler. Every other type
				' goes to DataObjectsChangedCallBack.
				If TypeOf o Is UserLastZoneData Then
					RecordsAddedOrUpdatedHandler(New List(Of BaseData) From {o})
				Else
					DataObjectsChangedCallBack(New List(Of BaseData) From {o})
				End If
				If bReaderDoorChanged Then ReaderDoorChanged(CType(o, ReaderData))

				' Activities are queued only for objects with a positive id. A send is attempted
				' only when queuing reports something was added.
				If g_ExternalDataManager IsNot Nothing AndAlso o.id > 0 Then
					If g_ExternalDataManager.InsertActivityForDataManagerObjectUpdate(o) Then
						DataManagerActualSendActivitiesIfAvailable()
					End If
				End If
			Else
				' Save failures are both shown and logged, and sErr holds the message from
				' UpdateOrCreate2.
				ShowErrorMessage(sErr)
				WriteLog("ERROR SAVING DATA: " & sErr, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.API)
			End If
		Else
			sErr = "Service Not Licensed"
		End If

		Return bRet
	End Function

	'external API
	Sub DataObjectsUpdated(lst As List(Of BaseData)) Implements IXPressEntryAPICallbacks.DataObjectsUpdated, IXPressEntryAPI.DataObjectsUpdated
		' Both contracts' DataObjectsUpdated calls go straight to the same change callback used
		' after a successful save.
		DataObjectsChangedCallBack(lst)
	End Sub
End Class
