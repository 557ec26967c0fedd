' Deletes data objects by external id or numeric id, then passes notice of changes, deletions and
' new activities to connected callback clients, event subscribers, the HTTP cache and, for
' deletions, the external data manager. Both delete entry points check the license flag and edit
' permission, build a WHERE clause and hand it to one helper. The helper stamps deleted_at on most
' types but removes print_station rows outright. Only when a row was affected do the entry points
' refresh the cached versions response and fire the deletion callback. A shared validation routine
' checks NotEmpty and NotDuplicate fields and type-specific uniqueness rules before an object is
' saved.
Imports System.Data.Common
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Security
Imports System.Web.UI.WebControls
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.DatabaseSync.modDataManagerClasses
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntry
Imports System.Reflection
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Twilio.Types
Imports System.Web
Imports Certes
Imports System.Deployment
Imports System.Runtime.Serialization.Formatters.Binary
Imports Microsoft.Win32
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Alerts
Imports System.Web.Configuration
Imports System.Collections
Imports System.Collections.Generic
Imports Ralvaria.Encryption
Imports System.Collections.Concurrent
Imports System.Web.Script.Serialization

Partial Public Class cXPEServiceHost
    Implements XPressEntry.IXPressEntryAPI, XPressEntry.IXPressEntryAPICallbacks, XPressEntry.IXPressEntryCommonAPI


    Public Function DeleteDataObjectByExternal(tName As ApplicationDataTypes, sExternalID As String, ByRef sErr As String) As Boolean Implements XPressEntry.IXPressEntryAPI.DeleteDataObjectByExternal 'generic call used when the underlying table is known.
        WriteLog("DeleteDataObject: " & tName.ToString & " external_id: " & sExternalID, LOG_TYPE.INFORMATION, Ralvaria.Utilities.Logging.LOG_SOURCE.API)

        Dim bRet As Boolean = False
        ' An invalid license returns False with "Service Not Licensed". A failed edit-permission
        ' check returns False and leaves sErr as CanLoginEditData set it.
        If g_bLicenseValid Then
            If Not CanLoginEditData(sErr, Nothing) Then
                Return bRet
            End If
            ' Single quotes are doubled so the value stays inside the SQL literal; an id of O'Neil
            ' becomes external_id='O''Neil'. A Nothing id is treated as an empty string.
            Dim sWhere As String = "external_id='" & If(sExternalID, "").Replace("'", "''") & "'"
            ' For print_station only, the object is captured before the helper runs. For every
            ' other type this stays Nothing, so the If inside the callback argument falls through
            ' to a fresh read.
            Dim bdBeforeDelete As BaseData = If(tName.Equals(ApplicationDataTypes.print_station), GetDataObjectByExternalID(tName, sExternalID, sErr), Nothing)
            bRet = DeleteDataObjectHelper(tName, sWhere, sErr)
            If bRet Then
                UpdateCachedVersionsResponse()
                ' The object is read after the delete has been written (a print_station is read
                ' before, as its row is removed), and listeners are notified only when a row changed.
                DataObjectsDeletedCallBack(New List(Of BaseData) From {If(bdBeforeDelete, GetDataObjectByExternalID(tName, sExternalID, sErr))})
            End If
        Else
            sErr = "Service Not Licensed"
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Follows the same flow as the external-id overload. Because the key is an Integer, the clause
    ''' is built by concatenation, so 42 gives "id=42".
    ''' </summary>
    Public Function DeleteDataObject(tName As ApplicationDataTypes, iXPressEntryID As Integer, ByRef sErr As String) As Boolean Implements XPressEntry.IXPressEntryAPI.DeleteDataObject 'generic call used when the underlying table is known.
        WriteLog("DeleteDataObject: " & tName.ToString & " id: " & iXPressEntryID, LOG_TYPE.INFORMATION, Ralvaria.Utilities.Logging.LOG_SOURCE.API)

        Dim bRet As Boolean = False
        If g_bLicenseValid Then
            If Not CanLoginEditData(sErr, Nothing) Then
                Return bRet
            End If
            Dim sWhere As String = "id=" & iXPressEntryID
            Dim bdBeforeDelete As BaseData = If(tName.Equals(ApplicationDataTypes.print_station), GetDataObject(tName, iXPressEntryID, sErr), Nothing)
            bRet = DeleteDataObjectHelper(tName, sWhere, sErr)
            If bRet Then
                UpdateCachedVersionsResponse()
                ' The list always holds exactly one entry. The data-manager loop in
                ' DataObjectsDeletedCallBack skips that entry if it is Nothing or has no positive
                ' id.
                DataObjectsDeletedCallBack(New List(Of BaseData) From {If(bdBeforeDelete, GetDataObject(tName, iXPressEntryID, sErr))})
            End If
        Else
            sErr = "Service Not Licensed"
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Resolves the model type for tName and takes the table name from its ParentTable attribute.
    ''' It then runs either a DELETE or an UPDATE stamping deleted_at and updated_at with NOW(). The
    ''' UPDATE has no deleted_at IS NULL filter, so soft-deleting an already soft-deleted row still
    ''' counts as a change and returns True.
    ''' </summary>
    Private Function DeleteDataObjectHelper(tName As ApplicationDataTypes, sWhere As String, ByRef sErr As String) 'generic call used when the underlying table is known.

        Dim t As Type = BaseData.GetTypeFromApplicationDataType(tName)

        Dim sTableName As String = ""
        ' A model type without a ParentTable attribute fails before any SQL is sent.
        Dim ptTable As ParentTable = CType(Attribute.GetCustomAttribute(t, GetType(ParentTable)), ParentTable)
        If ptTable IsNot Nothing Then
            sTableName = ptTable.table_name
        Else
            sErr = "No Attribute Table Name"
            Return False
        End If

        Dim iChanged As Integer = 0

        If tName.Equals(ApplicationDataTypes.print_station) Then
            Dim strSQL As String = "DELETE FROM " & sTableName & " WHERE " & sWhere
            iChanged = ExecuteNonQuery(strSQL, sErr)
        Else
            Dim strSQL As String = "UPDATE " & sTableName & " set deleted_at=NOW(), updated_at=NOW() WHERE " & sWhere
            iChanged = ExecuteNonQuery(strSQL, sErr)
        End If

        ' Any affected-row count of zero or less yields False; sErr carries whatever
        ' ExecuteNonQuery reported.
        Return iChanged > 0
    End Function

    ''' <summary>
    ''' Adapts a BaseData list to the typed callback. Cast is enumerated by ToList, so any element
    ''' that is not an ActivityData raises InvalidCastException before any client is called.
    ''' </summary>
    Public Sub ActivitiesCreatedHandler(lst As List(Of BaseData))
        ActivityCreatedCallback(lst.Cast(Of ActivityData).ToList())
    End Sub

    ''' <summary>
    ''' Fills in missing display names on each activity, then broadcasts the list. The names are
    ''' written into the same objects, so clients and event handlers receive the enriched values.
    ''' </summary>
    Public Sub ActivityCreatedCallback(lst As List(Of ActivityData)) Implements IXPressEntryAPICallbacks.ActivityCreatedCallback
        WriteLog("IXPressEntrySDKCallbacks_ActivityCreatedCallBack: " & lst.Count, LOG_TYPE.INFORMATION, Ralvaria.Utilities.Logging.LOG_SOURCE.API)
        UpdateCachedVersionsResponse()

        Dim dbConn As DbConnection = Nothing
        Try
            ' One connection serves every lookup in the batch. An exception stops enrichment for
            ' the remaining activities, but the Catch only logs, so the broadcast below still
            ' runs.
            dbConn = NewDBConnection(g_sConn, g_iConnType)
            dbConn.Open()
            For Each activity In lst
                ' A lookup runs only when the name is empty and the id is positive, so names
                ' already supplied and ids of zero cost no query.
                If (String.IsNullOrEmpty(activity.door_name) AndAlso activity.door_id > 0) Then
                    activity.door_name = GetFieldFromID(activity.door_id, "doors", "name", , dbConn)
                End If

                If (String.IsNullOrEmpty(activity.reader_name) AndAlso activity.reader_id > 0) Then
                    activity.reader_name = GetFieldFromID(activity.reader_id, "readers", "name", , dbConn)
                End If

                If (String.IsNullOrEmpty(activity.zone_start_name) AndAlso activity.zone_start_id > 0) Then
                    activity.zone_start_name = GetFieldFromID(activity.zone_start_id, "zones", "name", , dbConn)
                End If

                If (String.IsNullOrEmpty(activity.zone_end_name) AndAlso activity.zone_end_id > 0) Then
                    activity.zone_end_name = GetFieldFromID(activity.zone_end_id, "zones", "name", , dbConn)
                End If

                ' Muster activities also get the user's names, picture id and company name. The
                ' LEFT JOIN keeps the user row even when the user has no company.
                If (TypeOf activity Is MusterActivityData) Then
                    Dim muster As MusterActivityData = CType(activity, MusterActivityData)

                    If (muster.user Is Nothing AndAlso muster.user_id > 0) Then
                        Dim sErrdummy As String = ""
                        Dim dt As DataTable = GetDataTableBySQL("SELECT users.id as user_id, users.first_name, users.last_name, users.picture_id, c.name as company_name
                                                     FROM users 
                                                     LEFT JOIN companies c on c.id = users.company_id 
                                                     WHERE users.id = '" & muster.user_id & "'", dbConn, Nothing, sErrdummy)
                        ' Only the first row is used. With no rows or a failed query, muster.user
                        ' stays Nothing, and the error text in sErrdummy is dropped.
                        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                            muster.FillUserBaseDataFromSelf(dt.Rows(0))
                        End If
                    End If
                End If

            Next

        Catch ex As Exception
            WriteLog("Failed to Add additional info to activity object: " & GetExceptionText(ex), LOG_TYPE.ERROR, Ralvaria.Utilities.Logging.LOG_SOURCE.API)
        Finally
            If dbConn IsNot Nothing Then
                If dbConn.State = ConnectionState.Open Then dbConn.Close()
                dbConn.Dispose()
                dbConn = Nothing
            End If
        End Try

        ' Each client is called in its own Try, so an exception from one client does not stop
        ' delivery to the rest. Such exceptions are discarded without logging.
        For Each client In connectedClients.Values
            Try
                client.Value.ActivityCreatedCallback(lst)
            Catch ex As Exception

            End Try
        Next
        ' The event fires only after every connected client has been called.
        RaiseEvent ActivityCreated(lst)
    End Sub

    ''' <summary>
    ''' Broadcasts to clients first, then raises the event, then updates the HTTP cache. Unlike the
    ''' activity path, there is no enrichment and no cached-versions refresh here.
    ''' </summary>
    Public Sub DataObjectsChangedCallBack(lst As List(Of BaseData)) Implements IXPressEntryAPICallbacks.DataObjectsChangedCallBack
        WriteLog("IXPressEntrySDKCallbacks_DataObjectsChangedCallBack: " & lst.Count, LOG_TYPE.INFORMATION, Ralvaria.Utilities.Logging.LOG_SOURCE.API)

        For Each client In connectedClients.Values
            Try
                client.Value.DataObjectsChangedCallBack(lst)
            Catch ex As Exception

            End Try
        Next
        RaiseEvent DataObjectsChanged(lst)

        XPressEntryHTTPAPI.UpdateHTTPCacheWithChanges(lst)
    End Sub

    ''' <summary>
    ''' Uses the same fan-out order as the change callback, then adds the data-manager step for
    ''' deletions.
    ''' </summary>
    Public Sub DataObjectsDeletedCallBack(lst As List(Of BaseData)) Implements IXPressEntryAPICallbacks.DataObjectsDeletedCallBack
        WriteLog("IXPressEntrySDKCallbacks_DataObjectsDeletedCallBack: " & lst.Count, LOG_TYPE.INFORMATION, Ralvaria.Utilities.Logging.LOG_SOURCE.API)
        For Each client In connectedClients.Values
            Try
                client.Value.DataObjectsDeletedCallBack(lst)
            Catch ex As Exception

            End Try
        Next
        RaiseEvent DataObjectsDeleted(lst)

        XPressEntryHTTPAPI.UpdateHTTPCacheWithDeletions(lst)

        ' Runs only when a data manager is configured. Each non-Nothing object with a positive id
        ' may queue an activity on one shared connection, and the send happens at most once per
        ' batch. For example, three objects where only the second insert returns True trigger
        ' exactly one send.
        If g_ExternalDataManager IsNot Nothing Then
            Try
                Using DBC As DbConnection = NewDBConnection(g_sConn)
                    DBC.Open()
                    Dim bCallDataManagerSync As Boolean = False
                    For Each o In lst
                        If (o IsNot Nothing AndAlso o.id > 0) Then
                            If g_ExternalDataManager.InsertActivityForDataManagerObjectUpdate(o, DBC) Then
                                If Not bCallDataManagerSync Then
                                    bCallDataManagerSync = True
                                End If
                            End If
                        End If
                    Next
                    DBC.Close()
                    If bCallDataManagerSync Then
                        DataManagerActualSendActivitiesIfAvailable()
                    End If

                End Using
            Catch ex As Exception
                ' By this point clients, subscribers and the HTTP cache have already been told of
                ' the deletion, so a failure here is only logged.
                WriteLog("Failed to send deletions to data manager: " & GetExceptionText(ex), LOG_TYPE.ERROR, Ralvaria.Utilities.Logging.LOG_SOURCE.API)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reloads dataObj by its id, replacing the caller's object. For each dependency listed for the
    ''' type, it loads rows whose destination column equals the object's source-column value and
    ''' attaches them to the object. Returns False if the object is not found or any exception
    ''' occurs.
    ''' </summary>
    Public Function GetDataObjectAndDepedencies(XPEType As ApplicationDataTypes, bGetDeleted As Boolean, bGetDeletedDependencies As Boolean, ByRef dataObj As BaseData, ByRef sErr As String) As Boolean Implements XPressEntry.IXPressEntryAPI.GetDataObjectAndDepedencies
        Dim c As DbConnection = Nothing

        ' dataObj is dereferenced before the Try, so a Nothing argument raises to the caller
        ' instead of returning False.
        WriteLog("GetDataObjectAndDependencies: " & dataObj.ToString(), LOG_TYPE.INFORMATION, Ralvaria.Utilities.Logging.LOG_SOURCE.API)

        Try
            c = NewDBConnection(g_sConn)
            c.Open()
            Dim map As AdditionalFieldMapping = Nothing
            Dim sWhere As String = " id = " & dataObj.id
            ' User queries use the table-qualified users.id, and user dependencies below are
            ' qualified the same way.
            If (XPEType = ApplicationDataTypes.user) Then
                sWhere = " users.id = " & dataObj.id
            End If
            Dim deps As List(Of TableDependencyInfo) = BaseData.GetDependentTableList(XPEType)

            Dim list As List(Of BaseData) = GetList(BaseData.GetTypeFromApplicationDataType(XPEType), sWhere, "", sErr, -1, -1, map, c, Nothing)

            If (list IsNot Nothing AndAlso list.Count > 0) Then
                ' When several rows match, the first one becomes the returned object.
                dataObj = list(0)
            Else
                Return False
            End If

            Dim t As Type = BaseData.GetTypeFromApplicationDataType(XPEType)

            If dataObj IsNot Nothing AndAlso deps IsNot Nothing Then

                For Each dep In deps
                    ' The source column is read by reflection as a public field of the model type
                    ' and converted with CInt. A value of zero or less skips that dependency
                    ' without querying.
                    Dim iDepValue As Integer = CInt(t.GetField(dep.sSourceColumn).GetValue(dataObj))
                    If (iDepValue > 0) Then
                        Dim tmpWhereDeleted As String
                        ' Deleted dependencies are included when requested. print_station
                        ' dependencies are never filtered on deleted_at, matching the helper that
                        ' removes those rows instead of stamping them.
                        If (bGetDeletedDependencies OrElse dep.applicationDataType = ApplicationDataTypes.print_station) Then
                            tmpWhereDeleted = " "
                        Else
                            If (dep.applicationDataType = ApplicationDataTypes.user) Then
                                tmpWhereDeleted = " users.deleted_at IS NULL AND "
                            Else
                                tmpWhereDeleted = " deleted_at IS NULL AND "
                            End If

                        End If
                        If (dep.applicationDataType = ApplicationDataTypes.user) Then
                            tmpWhereDeleted = tmpWhereDeleted & "users." & dep.sDestinationColumn & " = " & iDepValue
                        Else
                            ' With deleted rows excluded and a value of 7, the filter becomes "
                            ' deleted_at IS NULL AND <sDestinationColumn> = 7".
                            tmpWhereDeleted = tmpWhereDeleted & dep.sDestinationColumn & " = " & iDepValue
                        End If
                        Dim tmplist As List(Of BaseData) = GetList(BaseData.GetTypeFromApplicationDataType(dep.applicationDataType), tmpWhereDeleted, "", sErr, -1, -1, Nothing, c, Nothing)

                        If (tmplist IsNot Nothing AndAlso tmplist.Count > 0) Then
                            For Each tmpdata In tmplist
                                ' Every matching row is appended, so a one-to-many dependency adds
                                ' several entries that share the same column name.
                                dataObj.lstDependencies.Add(New BaseDataDependency(dep.sDestinationColumn, tmpdata))
                            Next
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            sErr = "Error in fetching user dependencies : " & ex.Message
            Return False
        Finally
            ' Runs on every exit, including the early Return False and the Catch, so the
            ' connection is always closed and disposed.
            If c IsNot Nothing Then
                If c.State = ConnectionState.Open Then c.Close()
                c.Dispose()
                c = Nothing
            End If
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Validates an object before it is saved. Instead of stopping at the first problem, it adds
    ''' every offending field name to lstInvalidFields and appends a message to sErr. The caller
    ''' must pass a non-Nothing lstInvalidFields. Returns False if any check failed.
    ''' </summary>
    Private Shared Function VerifyData(bd As BaseData, sTable As String, ByRef lstInvalidFields As List(Of String), conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim bIsValid As Boolean = True

        Dim t As System.Type = bd.GetType

        Dim sTName As String = t.ToString
        ' Field lists are cached per type in a shared table keyed by the type's full name. They
        ' are built on first use and reused by later calls.
        If Not m_HTGenericFieldInfo.Contains(sTName) Then
            m_HTGenericFieldInfo(sTName) = modDataManagerClasses.BuildFieldInfoFromObject(t)
        End If
        Dim genfis As List(Of System.Reflection.FieldInfo) = m_HTGenericFieldInfo(sTName)

        If sErr Is Nothing Then
            sErr = ""
        End If
        Dim iID As Integer = bd.id
        ' For an object without an id but with an external_id, the existing row's id is looked up
        ' so the duplicate checks below exclude the object itself. Otherwise iID stays at zero or
        ' less, and "id <> @id" excludes no row.
        If iID <= 0 AndAlso Not String.IsNullOrEmpty(bd.external_id) Then
            iID = GetIDFromField(bd.external_id, sTable, "external_id", -1, True, conn, trans, False)
        End If

        For Each f As FieldInfo In genfis
            For Each cad As CustomAttributeData In f.CustomAttributes
                ' NotEmpty requires Integer fields to be positive, with Nothing read as -1. All
                ' other field types must convert to a non-empty string.
                If cad.AttributeType = GetType(NotEmpty) Then
                    If f.FieldType Is GetType(Integer) Then
                        Dim iData As Integer = NullToInteger(f.GetValue(bd), -1)
                        If iData <= 0 Then
                            lstInvalidFields.Add(f.Name)
                            sErr &= f.Name & " must be set. "
                            bIsValid = False
                        End If


                    Else
                        Dim sData As String = NullToString(f.GetValue(bd))
                        If sData = "" Then
                            lstInvalidFields.Add(f.Name)
                            sErr &= f.Name & " can not be blank. "
                            bIsValid = False
                        End If
                    End If
                End If
            Next
            For Each cad As CustomAttributeData In f.CustomAttributes
                ' A field already flagged, for example as blank, gets no duplicate check, so each
                ' field produces at most one message here.
                If lstInvalidFields.Contains(f.Name) Then
                    Exit For
                End If
                If cad.AttributeType = GetType(NotDuplicate) Then
                    Dim sData As String = f.GetValue(bd)
                    If Not String.IsNullOrEmpty(sData) Then
                        Dim lst As New List(Of DbParameter)
                        lst.Add(NewDbParameter(f.Name, DbType.String, sData))
                        lst.Add(NewDbParameter("id", DbType.Int32, iID))
                        ' Counts other non-deleted rows in the same table that hold the same
                        ' value, leaving out the object's own id. The field name serves as both
                        ' the bracketed column and the parameter name.
                        Dim iCount As Integer = ExecuteScalarQuery("SELECT COUNT(id) FROM " & sTable & " WHERE (deleted_at IS NULL) AND ([" & f.Name & "]=@" & f.Name & ") AND (id <> @id)", lst, g_sConn, conn, trans, sErr)
                        If iCount > 0 Then
                            bIsValid = False
                            lstInvalidFields.Add(f.Name)
                            sErr &= f.Name & " is already in use. "
                            bIsValid = False
                        End If

                    End If
                End If
            Next
        Next

        If TypeOf bd Is UserData Then
            Dim ud As UserData = CType(bd, UserData)
            ' Equal start and end dates pass; only a start strictly after the end fails.
            If ud.start_date > ud.end_date Then
                lstInvalidFields.Add("start_date")
                sErr &= "Start Date is after End Date."
                bIsValid = False
            End If

            ' Uniqueness of employee_no is enforced only when the setting is on and the value is
            ' non-empty.
            If Not String.IsNullOrEmpty(ud.employee_no) AndAlso modXpressEntry.g_Settings.EmployeeNoUnique Then
                Dim lst As New List(Of DbParameter)
                lst.Add(NewDbParameter("employee_no", DbType.String, ud.employee_no))
                lst.Add(NewDbParameter("id", DbType.Int32, iID))
                Dim iCount As Integer = ExecuteScalarQuery("SELECT COUNT(id) FROM " & sTable & " WHERE (deleted_at IS NULL) AND ([employee_no]=@employee_no) AND (id <> @id)", lst, g_sConn, conn, trans, sErr)
                If iCount > 0 Then
                    lstInvalidFields.Add("employee_no")
                    sErr &= "employee_no is already in use. "
                    bIsValid = False
                End If
            End If
        ElseIf TypeOf bd Is DoorData Then
            Dim dd As DoorData = CType(bd, DoorData)
            If (dd.badge_id > 0) Then 'ignore blank rfid id
                Dim lst As New List(Of DbParameter)
                lst.Add(NewDbParameter("badge_id", DbType.Int32, dd.badge_id))
                lst.Add(NewDbParameter("id", DbType.Int32, iID))
                ' The query names the doors table directly rather than using sTable.
                Dim iCount As Integer = ExecuteScalarQuery("SELECT COUNT(id) FROM doors WHERE (deleted_at IS NULL) AND ([badge_id]=@badge_id) AND (id <> @id)", lst, g_sConn, conn, trans, sErr)
                If iCount > 0 Then
                    lstInvalidFields.Add("badge_id")
                    sErr &= "Door RFID Tag is in use on another door. "
                    bIsValid = False
                End If
            End If

        ElseIf TypeOf bd Is BadgeData Then
            Dim badge As BadgeData = CType(bd, BadgeData)
            If (badge.badge_no.Contains("'")) Then
                lstInvalidFields.Add("badge_no")
                sErr &= "Badge # Contains Invalid Character ""'""."
                bIsValid = False
            End If
        ElseIf TypeOf bd Is RoleData Then
            Dim Role As RoleData = CType(bd, RoleData)
            ' When this role is marked default, any other non-deleted role with a nonzero
            ' is_default fails validation. Clearing the flag is never checked.
            If (Role.is_default) Then
                Dim lst As New List(Of DbParameter)
                lst.Add(NewDbParameter("id", DbType.Int32, iID))
                Dim iCount As Integer = ExecuteScalarQuery("SELECT COUNT(id) FROM roles WHERE (deleted_at IS NULL) AND ([is_default]<> 0) AND (id <> @id)", lst, g_sConn, conn, trans, sErr)
                If iCount > 0 Then
                    lstInvalidFields.Add("is_default")
                    sErr &= "Only one default Role is Allowed. "
                    bIsValid = False
                End If

            End If
        ElseIf TypeOf bd Is UserProfileData Then
            Dim up As UserProfileData = CType(bd, UserProfileData)
            ' Applies the same single-default rule as roles, here to user profiles.
            If (up.is_default) Then
                Dim lst As New List(Of DbParameter)
                lst.Add(NewDbParameter("id", DbType.Int32, iID))
                Dim iCount As Integer = ExecuteScalarQuery("SELECT COUNT(id) FROM user_profiles WHERE (deleted_at IS NULL) AND ([is_default]<> 0) AND (id <> @id)", lst, g_sConn, conn, trans, sErr)
                If iCount > 0 Then
                    lstInvalidFields.Add("is_default")
                    sErr &= "Only one default User Profile is Allowed. "
                    bIsValid = False
                End If

            End If

        End If

        Return bIsValid
    End Function

End Class
