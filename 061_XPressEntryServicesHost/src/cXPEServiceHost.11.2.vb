Imports XPressEntry
Imports System.IO
Imports Ralvaria
Imports Ralvaria.Utilities
Imports XPressEntryHTTPAPI = XPressReports.XPressEntryHTTPAPI
Imports System.Drawing
Imports System.Data.Common
Imports HelperFunctions = XPressReports.HelperFunctions

<System.ComponentModel.DesignerCategory("code")>
<ServiceModel.ServiceBehavior(InstanceContextMode:=ServiceModel.InstanceContextMode.PerSession, IncludeExceptionDetailInFaults:=True, UseSynchronizationContext:=False, ConcurrencyMode:=ServiceModel.ConcurrencyMode.Multiple)>
Partial Public Class cXPEServiceHost
Implements IXPressEntryAPI
Implements IXPressEntryAPICallbacks
Implements IXPressEntryCommonAPI

#Region "Process Users"

Public Function CreateOrUpdateGuestUser(ByVal bNewRecord As Boolean, ByRef iUserID As Integer, ByVal sFirst As String, ByVal sLast As String, ByVal sMiddle As String, ByVal sRoleID As String, ByVal sGroupID As String,
                                        ByVal sCompanyID As String, ByVal sBadgeNo As String, ByVal sAlternateBadgeNo As String, ByVal sEmployeeNo As String, ByVal sB64Pic As String, ByVal sIDImage As String, ByRef sErr As String,
                                        salutation As String, gender As String, title As String, email As String, address1 As String, address2 As String, city As String, state As String, zip As String,
                                        telephone1 As String, telephone2 As String, badge_type As String, company_name As String, raw_scan As String, TemplateType As String, FP1Template As String, FP2Template As String,
                                        FP1Image As String, FP2Image As String, is_visitor As Boolean, host_id As Integer, sStartDate As String, sEndDate As String, nda_signed As Boolean,
                                        Optional ByVal conn As DbConnection = Nothing, Optional ByVal trans As DbTransaction = Nothing, Optional ByRef iBadgeID As Integer = -1, Optional ByRef iAlternateBadgeID As Integer = -1) As Boolean Implements IXPressEntryAPI.CreateOrUpdateGuestUser

    Dim sData As New List(Of String)
    Dim vData As New List(Of Object)

    sData.Add("login") : vData.Add("")
    sData.Add("first_name") : vData.Add(sFirst.Trim)
    sData.Add("last_name") : vData.Add(sLast.Trim)
    sData.Add("mi") : vData.Add(sMiddle.Trim)
    sData.Add("company_id") : vData.Add(sCompanyID)
    sData.Add("employee_no") : vData.Add(sEmployeeNo)

    sData.Add("email") : vData.Add(email)
    sData.Add("telephone") : vData.Add(telephone2)

    sData.Add("role_id") : vData.Add(sRoleID)
    sData.Add("updated_by") : vData.Add(IIf(LoggedInUser.UserID <> -1, LoggedInUser.UserID, ""))
    sData.Add("created_by") : vData.Add(IIf(LoggedInUser.UserID <> -1, LoggedInUser.UserID, ""))

    sData.Add("salutation") : vData.Add(salutation.Trim)
    sData.Add("gender") : vData.Add(gender.Trim)
    sData.Add("title") : vData.Add(title.Trim)
    sData.Add("raw_scan") : vData.Add(raw_scan.Trim)
    sData.Add("is_visitor") : vData.Add(is_visitor)
    sData.Add("host_id") : vData.Add(host_id)
    sData.Add("start_date") : vData.Add(sStartDate)
    sData.Add("end_date") : vData.Add(sEndDate)
    sData.Add("nda_signed") : vData.Add(nda_signed)

    sData.Add("address_line_1") : vData.Add(address1)
    sData.Add("address_line_2") : vData.Add(address2)
    sData.Add("address_city") : vData.Add(city)
    sData.Add("state") : vData.Add(state)
    sData.Add("address_zip") : vData.Add(zip)

    sData.Add("updated_at") : vData.Add(cDb.UtcNowForDBInsert)
    sData.Add("created_at") : vData.Add(cDb.UtcNowForDBInsert)

    Dim bRet As Boolean = False
    Dim iReaderImageID As Integer = -1
    If bNewRecord = True Then
        Dim existParams As New List(Of DbParameter) From {DatabaseSync.modDatabase.NewDbParameter("badge_no", DbType.String, If(sBadgeNo, ""), -1)}
        Dim bExisting As Boolean = DatabaseSync.modDatabase.DoRecordsExist("SELECT id FROM badges WHERE badge_no=@badge_no AND deleted_at IS NULL", existParams, conn, trans, sErr)
        If bExisting Then
            'A user exists with this badge-- don't insert.
            AddToAppSpecificDatabaseLog("Attempted to enroll duplicate badge-" & sBadgeNo, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.DESKTOP)
            bRet = False
        Else
            bRet = DatabaseSync.modDatabase.InsertRecord(sData, vData, "users", DatabaseSync.modDatabase.g_sConn, 0, conn, trans, sErr, False, iUserID)
        End If
    Else
        bRet = DatabaseSync.modDatabase.UpdateRecord(sData, vData, "users", DatabaseSync.modDatabase.g_sConn, "WHERE id=" & CStr(iUserID), 0, conn, trans, sErr, False)
    End If

    If bRet = True Then
        If sBadgeNo <> "" Then
            Dim sSQL As String = "UPDATE badges set updated_at=NOW(), deleted_at=NULL WHERE badge_no=@badge_no AND user_id=" & iUserID
            Dim sRet As String = ""
            If DatabaseSync.modDatabase.ExecuteNonQuery(sSQL, New List(Of DbParameter) From {DatabaseSync.modDatabase.NewDbParameter("badge_no", DbType.String, sBadgeNo, -1)}, sRet, conn, trans) = 0 Then
                sSQL = "INSERT INTO badges (updated_at,deleted_at,badge_no,user_id) VALUES(NOW(), NULL,@badge_no," & CStr(iUserID) & ")"
                bRet = DatabaseSync.modDatabase.ExecuteNonQuery(sSQL, New List(Of DbParameter) From {DatabaseSync.modDatabase.NewDbParameter("badge_no", DbType.String, sBadgeNo, -1)}, sErr, conn, trans) > 0
                If bRet Then iBadgeID = DatabaseSync.modDatabase.GetMaxIdFromTable("badges", conn, trans, sErr)
            End If
        End If
        If sAlternateBadgeNo <> "" Then
            Dim sSQL As String = "UPDATE badges set updated_at=NOW(), deleted_at=NULL WHERE badge_no=@badge_no AND user_id=" & iUserID
            Dim sRet As String = ""
            If DatabaseSync.modDatabase.ExecuteNonQuery(sSQL, New List(Of DbParameter) From {DatabaseSync.modDatabase.NewDbParameter("badge_no", DbType.String, sAlternateBadgeNo, -1)}, sRet, conn, trans) = 0 Then
                sSQL = "INSERT INTO badges (updated_at,deleted_at,badge_no,user_id) VALUES(NOW(), NULL,@badge_no," & CStr(iUserID) & ")"
                bRet = DatabaseSync.modDatabase.ExecuteNonQuery(sSQL, New List(Of DbParameter) From {DatabaseSync.modDatabase.NewDbParameter("badge_no", DbType.String, sAlternateBadgeNo, -1)}, sErr, conn, trans) > 0
                If bRet Then iAlternateBadgeID = DatabaseSync.modDatabase.GetMaxIdFromTable("badges", conn, trans, sErr)
            End If
        End If

        If sB64Pic <> "" Then
            Dim oFile As New FileStream("temp.bmp", FileMode.Create)
            Dim bBin() As Byte
            bBin = Convert.FromBase64String(sB64Pic)
            oFile.Write(bBin, 0, bBin.Length)
            oFile.Close()
            StoreImageInDB(bBin, iUserID, iReaderImageID, True, sErr, conn, trans)
        End If

        If FP1Template <> "" Then
            SaveFingerPrint(CStr(iUserID), TemplateType, FP1Image, FP1Template, 1, Nothing, Nothing, conn, trans)
        End If

        If FP2Template <> "" Then
            SaveFingerPrint(CStr(iUserID), TemplateType, FP2Image, FP2Template, 2, Nothing, Nothing, conn, trans)
        End If

        'soft-delete older fingerprints
        Dim fp_del_sSQL As String = "UPDATE fingerprints SET deleted_at = NOW(), updated_at = NOW() WHERE user_id=" & iUserID & " AND deleted_at IS NULL AND id NOT IN (SELECT id FROM fingerprints WHERE user_id=" & iUserID & " ORDER BY created_at DESC LIMIT 2)"
        Dim fp_del_sRet As String = ""
        DatabaseSync.modDatabase.ExecuteNonQuery(fp_del_sSQL, fp_del_sRet, conn, trans, 0)

        If sIDImage <> "" Then
            SetUserImageField(Convert.FromBase64String(sIDImage), iUserID, "id_image", False, conn, trans)
        End If

        'Now add user to the right group
        Dim iRet As Integer = -1
        If String.IsNullOrEmpty(sGroupID) = False Then
            Dim iGroupID As Integer = -1
            If Integer.TryParse(sGroupID, iGroupID) Then
                Dim group_ids As New List(Of Integer)
                group_ids.Add(iGroupID)
                Dim sSQL As String = "INSERT INTO groups_users (created_at, updated_at, user_id, group_id) VALUES(NOW(),NOW()," & CStr(iUserID) & ",'" & CStr(iGroupID) & "')"

                If DatabaseSync.modDatabase.ExecuteNonQuery(sSQL, sErr, conn, trans, 0) <= 0 Then
                    AddToAppSpecificDatabaseLog("Error when adding guest user group:" & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR, Ralvaria.Utilities.Logging.LOG_SOURCE.DESKTOP)
                End If
                iRet = DatabaseSync.modDatabase.ExecuteScalarQuery(DatabaseSync.modDatabase.SQL_LAST_INSERTED_IDENTITY(conn), "", conn, trans, sErr)
            End If
        End If

        If g_ExternalDataManager IsNot Nothing Then
            g_ExternalDataManager.InsertActivityForDataManagers(iUserID, Models.modXPEModelDataTypes.ActivityType.USER_ROW_UPDATE, Nothing, conn, trans)
            g_ExternalDataManager.InsertActivityForDataManagers(iBadgeID, Models.modXPEModelDataTypes.ActivityType.BADGE_ROW_UPDATE, Nothing, conn, trans)
            g_ExternalDataManager.InsertActivityForDataManagers(iRet, Models.modXPEModelDataTypes.ActivityType.GROUP_USER_ROW_UPDATE, Nothing, conn, trans)
            g_ExternalDataManager.InsertActivityForDataManagers(iReaderImageID, Models.modXPEModelDataTypes.ActivityType.PICTURE_ROW_UPDATE, Nothing, conn, trans)
        End If
        Return True
    Else
        Return False
    End If
End Function
#End Region

Public Function AddVisitorToUser(iUserID As Integer, sFirstName As String, sLastName As String, iBadgeID As Integer, ByRef v As Models.VisitorData, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.AddVisitorToUser
    WriteLog("AddVisitorToUser: iUser: " & CStr(iUserID) & ": " & sLastName & "," & sFirstName, Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)
    Dim bRet As Boolean = False
    If iUserID <= 0 Or iBadgeID <= 0 Then
        sErr = "Invalid Parameter"
        Return False
    Else
        v = New Models.VisitorData
        v.first_name = sFirstName
        v.last_name = sLastName
        v.start_date = Now
        v.end_date = Now.AddHours(24)
        v.host_id = iUserID
        bRet = UpdateOrCreateDataObject(v, sErr)
        Dim iVisitorID As Integer = -1
        If v IsNot Nothing Then
            iVisitorID = v.id
        End If
        If bRet = True And iVisitorID > 0 Then
            bRet = SetTempBadgeToUser(iVisitorID, iBadgeID, sErr)
        End If
        Return bRet
    End If
End Function

Public Function DeleteVisitor(iVisitorID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.DeleteVisitor
    WriteLog("DeleteVisitor: " & CStr(iVisitorID), Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)
    If iVisitorID <= 0 Then
        sErr = "Invalid Parameter"
        Return False
    Else
        'Deleting actually sets their badge and credential to be removed.  They are auto-removed in a few minutes.
        Dim i As Integer = DatabaseSync.modDatabase.ExecuteScalarQuery("SELECT count(id) from users where is_visitor <> 0 AND id=" & CStr(iVisitorID), "", Nothing, Nothing, sErr)
        If i <= 0 Then
            Return False
        Else
            Dim sSQLDateTimeString As String = "DATETIME('now')"
            If DatabaseSync.modDatabase.g_iConnType = DatabaseSync.modDatabase.DB_TYPES.POSTGRESQL Then
                Dim dt As DateTime = DateTime.UtcNow
                sSQLDateTimeString = "'" & Format(dt, "yyyy-MM-dd HH:mm:ss.FFFFFFF") & "'"
            End If
            Dim sSQL As String = "UPDATE badges set updated_at=" & sSQLDateTimeString & ", user_id=-1 WHERE user_id=" & CStr(iVisitorID)
            DatabaseSync.modDatabase.ExecuteNonQuery(sSQL, sErr, Nothing, Nothing, 0)
            sSQL = "UPDATE users set updated_at=" & sSQLDateTimeString & ", deleted_at=" & sSQLDateTimeString & " WHERE is_visitor <> 0 AND id=" & CStr(iVisitorID)
            Dim sRet As String = ""
            Return DatabaseSync.modDatabase.ExecuteNonQuery(sSQL, sRet, Nothing, Nothing, 0) >= 0
        End If
    End If
End Function

Public Function BuildReaderSetupData(iReaderID As Integer, Optional ByRef sQRDecoded As String = "") As String Implements IXPressEntryAPI.BuildReaderSetupData
    Dim sError As String = ""
    If UseUserAdmin(sError) = False Then Return ""

    WriteLog("BuildReaderSetupData: " & CStr(iReaderID), Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)
    Dim sSQL As String = "SELECT * from readers where id=" & CStr(iReaderID)
    sError = ""
    Dim rows As DataRowCollection
    rows = DatabaseSync.modDatabase.GetDataRowsBySQL(sSQL, Nothing, Nothing, sError, -1)
    If rows IsNot Nothing AndAlso rows.Count > 0 Then
        Return XPressEntryHTTPAPI.BuildReaderSetupData(g_Settings, NullToString(rows(0)("name"), ""), NullToString(rows(0)("credential"), ""), iReaderID, sQRDecoded)
    End If
    Return ""
End Function


Public Function CreateReader(rdr As Models.ReaderData, bCreateDoor As Boolean, ByRef iReaderID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.CreateReader
    Dim randomBytes(15) As Byte
    Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
        rng.GetBytes(randomBytes)
    End Using
    Dim sCredential As String = CreateSalt(Convert.ToBase64String(randomBytes) & Now.ToLongTimeString)
    Dim bRet As Boolean = UpdateOrCreateDataObject(rdr, sErr)
    Dim params As New List(Of DbParameter) From {DatabaseSync.modDatabase.NewDbParameter("credential", DbType.String, sCredential, -1)}
    DatabaseSync.modDatabase.ExecuteNonQuery("update readers set updated_at=NOW(), credential=@credential where id=" & CStr(rdr.id), params, sErr, Nothing, Nothing)

    If bCreateDoor Then
        Dim iDoorID As Integer = modXpressEntry.FindOrCreateDoor(rdr.name & " Door")
        Dim sSQL As String = "UPDATE readers set updated_at=NOW(), door_id=" & CStr(iDoorID) & " WHERE id=" & CStr(rdr.id)
        Dim sRet As String = ""
        DatabaseSync.modDatabase.ExecuteNonQuery(sSQL, sRet, Nothing, Nothing, 0)
    End If

    Return bRet
End Function

Public Function FindOrCreateDoor(sName As String, sErr As String) As Models.DoorData Implements IXPressEntryAPI.FindOrCreateDoor
    If CanUserEditData(sErr) = False Then Return Nothing
    Dim iDoorID As Integer = modXpressEntry.FindOrCreateDoor(sName)
    Dim rows As DataRowCollection = DatabaseSync.modDatabase.GetDataRowsBySQL("SELECT * FROM doors where id=" & CStr(iDoorID), Nothing, Nothing, sErr, -1)
    If rows IsNot Nothing AndAlso rows.Count > 0 Then
        Return New Models.DoorData(rows(0))
    End If
    Return Nothing
End Function

#Region "HTTP Cache Admin"
#Region "REST CACHE ADMIN"
Public Sub ClearHTTPServiceCache() Implements IXPressEntryAPI.ClearHTTPServiceCache
    WriteLog("Clearing HTTP Service Cache", Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)
    XPressEntryHTTPAPI.ClearHttpServiceCache()
End Sub

Public Sub DumpHTTPServiceCache(sTable As String) Implements IXPressEntryAPI.DumpHTTPServiceCache
    WriteLog("Dumping HTTP Service Cache", Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)
    XPressEntryHTTPAPI.DumpHTTPServiceCache(sTable)
End Sub

Public Sub SetDebugHTTPCacheForTable(sTable As String, iLevel As Integer, bEnabled As Boolean) Implements IXPressEntryAPI.SetDebugHTTPCacheForTable
    If bEnabled Then
        WriteLog("Setting DEBUG for HTTP Service Cache table " & sTable & " ", Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)
    Else
        WriteLog("Clearing DEBUG for HTTP Service Cache table " & sTable & " ", Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)
    End If
    XPressEntryHTTPAPI.SetDebugHTTPCacheForTable(sTable, iLevel, bEnabled)
End Sub

#End Region
#End Region

#Region "Generic data import functions"
Private Function FindDataObjects(tName As Models.modXPEModelDataTypes.ApplicationDataTypes, sFilters As String, iLimit As Integer, iOffset As Integer, sOrder As String, ByRef sErr As String) As System.Collections.Generic.List(Of Models.BaseData) Implements IXPressEntryAPI.FindDataObjects
    WriteLog("IXPressEntrySDK_FindDataObjects: " & tName.ToString & " filters: " & NullToString(sFilters, "") & " LIMIT: " & CStr(iLimit) & " OFFSET: " & CStr(iOffset) & " ORDER: " & NullToString(sOrder, ""), Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)
    If g_bLicenseValid = True Then
        Dim additional_fieldmapping As Models.AdditionalFieldMapping = Nothing
        If tName = Models.modXPEModelDataTypes.ApplicationDataTypes.xpe_zones Then
            additional_fieldmapping = GetZonesAdditionalFieldMapping()
        End If
        Return GetList(Models.BaseData.GetTypeFromApplicationDataType(tName), sFilters, sOrder, sErr, iLimit, iOffset, additional_fieldmapping, Nothing)
    Else
        sErr = "Service Not Licensed"
        Return Nothing
    End If
End Function
Friend Function GetDataObjectCount(tName As Models.modXPEModelDataTypes.ApplicationDataTypes, sField As String, sFilters As String, ByRef sErr As String) As Integer
    WriteLog("FindDataObjectCount: " & tName.ToString & " filters: " & NullToString(sFilters, ""), Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)
    If g_bLicenseValid = True Then
        Return GetCount(Models.BaseData.GetTypeFromApplicationDataType(tName), sField, sFilters, sErr, Nothing)
    Else
        sErr = "Service Not Licensed"
        Return 0
    End If
End Function

Public Function GetDataObject(t As Models.modXPEModelDataTypes.ApplicationDataTypes, iXPressEntryID As Integer, ByRef sErr As String) As Models.BaseData Implements IXPressEntryAPI.GetDataObject
    WriteLog("SDK GetDataObject: " & t.ToString & " id: " & NullToString(iXPressEntryID, ""), Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)
    If g_bLicenseValid = True Then
        Dim additional_fieldmapping As Models.AdditionalFieldMapping = Nothing
        If t = Models.modXPEModelDataTypes.ApplicationDataTypes.xpe_zones Then
            additional_fieldmapping = GetZonesAdditionalFieldMapping()
        End If
        Dim sFilters As String = "WHERE id=" & CStr(iXPressEntryID)
        If t = Models.modXPEModelDataTypes.ApplicationDataTypes.xpe_users_last_zone Then
            sFilters = "WHERE users.id=" & CStr(iXPressEntryID)
        End If
        Dim l As List(Of Models.BaseData) = GetList(Models.BaseData.GetTypeFromApplicationDataType(t), sFilters, "", sErr, -1, -1, additional_fieldmapping, Nothing)
        If (l Is Nothing) OrElse (l.Count <> 1) Then Return Nothing
        Return l(0)
    Else
        sErr = "Service Not Licensed"
        Return Nothing
    End If
End Function

Public Function GetDataObjectByExternalID(t As Models.modXPEModelDataTypes.ApplicationDataTypes, sExternalID As String, ByRef sErr As String) As Models.BaseData Implements IXPressEntryAPI.GetDataObjectByExternalID
    WriteLog("GetDataObjectByExternalID: " & t.ToString & " external_id: " & NullToString(sExternalID, ""), Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)
    If g_bLicenseValid = True Then
        Dim additional_fieldmapping As Models.AdditionalFieldMapping = Nothing
        If t = Models.modXPEModelDataTypes.ApplicationDataTypes.xpe_zones Then
            additional_fieldmapping = GetZonesAdditionalFieldMapping()
        End If
        Dim sFilters As String = "WHERE external_id='" & Replace(sExternalID, "'", "''") & "'"
        If t = Models.modXPEModelDataTypes.ApplicationDataTypes.xpe_users_last_zone Then
            sFilters = "WHERE users.external_id='" & Replace(sExternalID, "'", "''") & "'"
        End If
        Dim l As List(Of Models.BaseData) = GetList(Models.BaseData.GetTypeFromApplicationDataType(t), sFilters, "", sErr, -1, -1, additional_fieldmapping, Nothing)
        If (l Is Nothing) OrElse (l.Count <> 1) Then Return Nothing
        Return l(0)
    Else
        sErr = "Service Not Licensed"
        Return Nothing
    End If
End Function

Public Function UpdateOrCreateDataObject(ByRef o As Models.BaseData, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.UpdateOrCreateDataObject
    If o Is Nothing Then
        WriteLog("ERROR SAVING. EMPTY INPUT OBJECT ", Ralvaria.Utilities.Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.API)
        Return False
    End If
    WriteLog("UpdateOrCreateDataObject: " & o.GetType.ToString & " id: " & CStr(o.id) & " external_id: " & NullToString(o.external_id, ""), Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)
    Dim bRet As Boolean = False
    If g_bLicenseValid = True Then
        Dim iDataID As Integer = -1
        If CanUserEditData(sErr) = False Then Return False
        bRet = UpdateOrCreate2(o, sErr, iDataID, Nothing, Nothing)
        If bRet = True Then
            If o.id <= 0 Then o.id = iDataID
            UpdateCachedVersionsResponse()
            If TypeOf (o) Is Models.UserLastZoneData Then
                RecordsAddedOrUpdatedHandler(New List(Of Models.BaseData) From {o})
            Else
                DataObjectsChangedCallBack(New List(Of Models.BaseData) From {o})
            End If

            If g_ExternalDataManager IsNot Nothing Then
                If o.id > 0 AndAlso g_ExternalDataManager.InsertActivityForDataManagerObjectUpdate(o, Nothing, Nothing) Then DataManagerActualSendActivitiesIfAvailable()
            End If
        Else
            ShowErrorMessages(sErr)
            WriteLog("ERROR SAVING DATA: " & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.API)
        End If
    Else
        sErr = "Service Not Licensed"
    End If
    Return bRet
End Function

Public Sub DataObjectsUpdated(lst As List(Of Models.BaseData)) Implements IXPressEntryCommonAPI.DataObjectsUpdated
    DataObjectsChangedCallBack(lst)
End Sub

Public Function RestoreDataObject(XPEType As Models.modXPEModelDataTypes.ApplicationDataTypes, bd As Models.BaseData, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.RestoreDataObject
    If bd Is Nothing Then
        sErr = "Must Specify id or external_id to restore."
        Return False
    End If
    Dim t As Type = Models.BaseData.GetTypeFromApplicationDataType(XPEType)
    Dim sParentTableName As String = ""
    Dim pt As Models.ParentTable = Attribute.GetCustomAttribute(t, GetType(Models.ParentTable))
    If pt IsNot Nothing Then
        sParentTableName = pt.table_name
    Else
        sErr = "No Parent Table Name"
        Return False
    End If
    Dim bUseExternalID As Boolean = False
    Dim restoreParams As New List(Of DbParameter)
    Dim sWhere As String = sParentTableName & ".id=" & CStr(bd.id)
    If bd.id <= 0 Then
        If String.IsNullOrEmpty(bd.external_id) Then
            sErr = "Must Specify id or external_id to restore."
            Return False
        Else
            bUseExternalID = True
            sWhere = sParentTableName & ".external_id=@external_id"
            restoreParams.Add(DatabaseSync.modDatabase.NewDbParameter("external_id", DbType.String, bd.external_id, -1))
        End If
    End If
    Dim sSQL As String = "UPDATE " & sParentTableName & " set " & sParentTableName & ".deleted_at=NULL, " & sParentTableName & ".updated_at=NOW() WHERE " & sWhere
    Dim iRet As Integer = DatabaseSync.modDatabase.ExecuteNonQuery(sSQL, restoreParams, sErr, Nothing, Nothing)
    Try
        Dim lst As New List(Of Models.BaseData)
        Dim restored As Models.BaseData
        If bUseExternalID Then
            restored = GetDataObjectByExternalID(XPEType, bd.external_id, sErr)
        Else
            restored = GetDataObject(XPEType, bd.id, sErr)
        End If
        If restored IsNot Nothing Then lst.Add(restored)
        DataObjectsChangedCallBack(lst)
    Catch ex As Exception

    End Try
    UpdateCachedVersionsResponse()
    Return iRet > 0
End Function


#End Region

End Class
