' Handles visitor deletion, reader setup text, and generic lookup and restore of model objects,
' all against the shared database module. DeleteVisitor detaches the visitor's badges before
' soft-deleting the user row. FindDataObjects and GetDataObject both go through GetList and refuse
' to run without a valid license. RestoreDataObject clears deleted_at, then reloads the object and
' passes it to DataObjectsChangedCallBack before refreshing cached versions.
Imports XPressEntry
Imports System.IO
Imports Ralvaria
Imports Ralvaria.Utilities
Imports XPressEntryHTTPAPI = XPressReports.XPressEntryHTTPAPI
Imports System.Drawing
Imports System.Data.Common
Imports HelperFunctions = XPressReports.HelperFunctions

Partial Public Class cXPEServiceHost
Implements IXPressEntryAPI
Implements IXPressEntryAPICallbacks
Implements IXPressEntryCommonAPI

#Region "Process Users"

#End Region

Public Function DeleteVisitor(iVisitorID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.DeleteVisitor
    WriteLog("DeleteVisitor: " & CStr(iVisitorID), Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)
    If iVisitorID <= 0 Then
        sErr = "Invalid Parameter"
        Return False
    Else
        'Deleting actually sets their badge and credential to be removed.  They are auto-removed in a few minutes.
        Dim i As Integer = DatabaseSync.modDatabase.ExecuteScalarQuery("SELECT count(id) from users where is_visitor <> 0 AND id=" & CStr(iVisitorID), "", Nothing, Nothing, sErr)
        ' Zero means no live visitor row has this id, so ordinary users can never be deleted
        ' through this path.
        If i <= 0 Then
            Return False
        Else
            ' The same timestamp expression is used for both updates, so the badges and the user
            ' get matching updated_at values.
            Dim sSQLDateTimeString As String = "DATETIME('now')"
            If DatabaseSync.modDatabase.g_iConnType = DatabaseSync.modDatabase.DB_TYPES.POSTGRESQL Then
                Dim dt As DateTime = DateTime.UtcNow
                ' On PostgreSQL the current UTC time is written as a quoted literal instead of the
                ' DATETIME('now') call.
                sSQLDateTimeString = "'" & Format(dt, "yyyy-MM-dd HH:mm:ss.FFFFFFF") & "'"
            End If
            ' Badges are moved to user -1 first. The result of this update is not checked and does
            ' not affect the return value.
            Dim sSQL As String = "UPDATE badges set updated_at=" & sSQLDateTimeString & ", user_id=-1 WHERE user_id=" & CStr(iVisitorID)
            DatabaseSync.modDatabase.ExecuteNonQuery(sSQL, sErr, Nothing, Nothing, 0)
            sSQL = "UPDATE users set updated_at=" & sSQLDateTimeString & ", deleted_at=" & sSQLDateTimeString & " WHERE is_visitor <> 0 AND id=" & CStr(iVisitorID)
            Dim sRet As String = ""
            ' The result depends only on the user update, and ">= 0" means an update that touches
            ' no rows still returns True.
            Return DatabaseSync.modDatabase.ExecuteNonQuery(sSQL, sRet, Nothing, Nothing, 0) >= 0
        End If
    End If
End Function

Public Function BuildReaderSetupData(iReaderID As Integer, Optional ByRef sQRDecoded As String = "") As String Implements IXPressEntryAPI.BuildReaderSetupData
    Dim sError As String = ""
    ' Without user admin rights this returns an empty string without logging or querying.
    If UseUserAdmin(sError) = False Then Return ""

    WriteLog("BuildReaderSetupData: " & CStr(iReaderID), Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)
    Dim sSQL As String = "SELECT * from readers where id=" & CStr(iReaderID)
    sError = ""
    Dim rows As DataRowCollection
    rows = DatabaseSync.modDatabase.GetDataRowsBySQL(sSQL, Nothing, Nothing, sError, -1)
    If rows IsNot Nothing AndAlso rows.Count > 0 Then
        ' Only the first matching reader row is used, and only its name and credential are passed
        ' on with the settings.
        Return XPressEntryHTTPAPI.BuildReaderSetupData(g_Settings, NullToString(rows(0)("name"), ""), NullToString(rows(0)("credential"), ""), iReaderID, sQRDecoded)
    End If
    ' An empty string also means the reader id was not found or the query failed.
    Return ""
End Function


#Region "HTTP Cache Admin"
#Region "REST CACHE ADMIN"
#End Region
#End Region

#Region "Generic data import functions"
Private Function FindDataObjects(tName As Models.modXPEModelDataTypes.ApplicationDataTypes, sFilters As String, iLimit As Integer, iOffset As Integer, sOrder As String, ByRef sErr As String) As System.Collections.Generic.List(Of Models.BaseData) Implements IXPressEntryAPI.FindDataObjects
    WriteLog("IXPressEntrySDK_FindDataObjects: " & tName.ToString & " filters: " & NullToString(sFilters, "") & " LIMIT: " & CStr(iLimit) & " OFFSET: " & CStr(iOffset) & " ORDER: " & NullToString(sOrder, ""), Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION, Logging.LOG_SOURCE.API)
    If g_bLicenseValid = True Then
        Dim additional_fieldmapping As Models.AdditionalFieldMapping = Nothing
        If tName = Models.modXPEModelDataTypes.ApplicationDataTypes.xpe_zones Then
            ' Zones need their extra field mapping, and GetDataObject applies the same rule so
            ' both lookups return the same shape.
            additional_fieldmapping = GetZonesAdditionalFieldMapping()
        End If
        ' The model type is resolved from the enum, and iLimit and iOffset are passed through
        ' unchanged for paging.
        Return GetList(Models.BaseData.GetTypeFromApplicationDataType(tName), sFilters, sOrder, sErr, iLimit, iOffset, additional_fieldmapping, Nothing)
    Else
        sErr = "Service Not Licensed"
        Return Nothing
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
            ' For this type the id column is qualified with the users table.
            sFilters = "WHERE users.id=" & CStr(iXPressEntryID)
        End If
        Dim l As List(Of Models.BaseData) = GetList(Models.BaseData.GetTypeFromApplicationDataType(t), sFilters, "", sErr, -1, -1, additional_fieldmapping, Nothing)
        ' Anything other than exactly one row returns Nothing, so a query that matches two rows is
        ' treated the same as no match.
        If (l Is Nothing) OrElse (l.Count <> 1) Then Return Nothing
        Return l(0)
    Else
        sErr = "Service Not Licensed"
        Return Nothing
    End If
End Function

Public Function RestoreDataObject(XPEType As Models.modXPEModelDataTypes.ApplicationDataTypes, bd As Models.BaseData, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.RestoreDataObject
    If bd Is Nothing Then
        sErr = "Must Specify id or external_id to restore."
        Return False
    End If
    Dim t As Type = Models.BaseData.GetTypeFromApplicationDataType(XPEType)
    Dim sParentTableName As String = ""
    ' The table to update comes from the ParentTable attribute on the model type, and a type
    ' without one cannot be restored.
    Dim pt As Models.ParentTable = Attribute.GetCustomAttribute(t, GetType(Models.ParentTable))
    If pt IsNot Nothing Then
        sParentTableName = pt.table_name
    Else
        sErr = "No Parent Table Name"
        Return False
    End If
    Dim bUseExternalID As Boolean = False
    Dim restoreParams As New List(Of DbParameter)
    ' For example, with parent table users and id 5 the clause is users.id=5. An id of 0 or less
    ' switches to matching on a parameterized external_id.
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
    ' Restoring clears deleted_at and sets updated_at to NOW(), so the row looks freshly changed
    ' to anything that syncs on updated_at.
    Dim sSQL As String = "UPDATE " & sParentTableName & " set " & sParentTableName & ".deleted_at=NULL, " & sParentTableName & ".updated_at=NOW() WHERE " & sWhere
    Dim iRet As Integer = DatabaseSync.modDatabase.ExecuteNonQuery(sSQL, restoreParams, sErr, Nothing, Nothing)
    Try
        Dim lst As New List(Of Models.BaseData)
        Dim restored As Models.BaseData
        If bUseExternalID Then
            ' The object is reloaded by the same key used in the update.
            restored = GetDataObjectByExternalID(XPEType, bd.external_id, sErr)
        Else
            restored = GetDataObject(XPEType, bd.id, sErr)
        End If
        If restored IsNot Nothing Then lst.Add(restored)
        ' The callback runs even when the reload finds nothing, and in that case it gets an empty
        ' list.
        DataObjectsChangedCallBack(lst)
    Catch ex As Exception

    End Try
    ' Cached versions are refreshed whether or not any row was restored.
    UpdateCachedVersionsResponse()
    ' True only when the update changed at least one row.
    Return iRet > 0
End Function


#End Region

End Class
