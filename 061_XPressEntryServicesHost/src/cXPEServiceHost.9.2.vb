Imports System.Data.Common
Imports System.Security.Permissions
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Encryption
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
<ServiceModel.ServiceBehavior(InstanceContextMode:=ServiceModel.InstanceContextMode.PerSession, IncludeExceptionDetailInFaults:=True, UseSynchronizationContext:=False, ConcurrencyMode:=ServiceModel.ConcurrencyMode.Multiple)>
<System.ComponentModel.DesignerCategory("code")>
Partial Public Class cXPEServiceHost
    Implements XPressEntry.IXPressEntryAPI
    Implements XPressEntry.IXPressEntryAPICallbacks
    Implements XPressEntry.IXPressEntryCommonAPI


    ''' <summary>
    ''' Makes the event's live join rows match dataList. Rows for ids not in the list are
    ''' soft-deleted, soft-deleted rows for listed ids are restored, and listed ids with no row at
    ''' all are inserted. Returns False as soon as a step fails, and the later steps are then not
    ''' run.
    ''' </summary>
    Private Function UpdateEventJoinTableFromList(iEventID As Integer, dataList As IEnumerable(Of BaseData), sJoinedTable As String, sFieldName As String, ByRef sErr As String) As Boolean

        Dim sSQL As String = ""
        Dim bSuccess = True
        Dim sDeletedStr As String = ""
        Dim oItemTemp As BaseData
        For Each oItemTemp In dataList
            sDeletedStr = sDeletedStr & CStr(oItemTemp.id) & ","
        Next
        sDeletedStr = sDeletedStr.TrimEnd(","c)

        ' An empty list would leave "IN ()", which is not valid SQL. With "-1" an empty list still
        ' runs, soft-deletes every live row for the event and restores none. For ids 3 and 7 the
        ' list is "3,7".
        If String.IsNullOrEmpty(sDeletedStr) Then
            sDeletedStr = "-1"
        End If

        'Set and Clear PURGE JOINED
        'Set deleted
        sSQL = "UPDATE " & sJoinedTable & " set deleted_at=NOW(),updated_at=NOW() where deleted_at IS NULL AND event_id=" & CStr(iEventID) & " AND " & sFieldName & " NOT IN (" & sDeletedStr & ")"
        ' A negative count from ExecuteNonQuery is the only failure signal checked here; sErr
        ' carries the message.
        If ExecuteNonQuery(sSQL, sErr, Nothing, Nothing, 0) < 0 Then
            bSuccess = False
        End If
        If bSuccess Then
            'Clear deleted
            sSQL = "UPDATE " & sJoinedTable & " set deleted_at=NULL,updated_at=NOW() where deleted_at IS NOT NULL AND event_id=" & CStr(iEventID) & " AND " & sFieldName & " IN (" & sDeletedStr & ")"
            If ExecuteNonQuery(sSQL, sErr, Nothing, Nothing, 0) < 0 Then
                bSuccess = False
            End If
        End If

        If bSuccess Then
            'Insert Missing
            For Each oItemTemp In dataList
                ' NOT EXISTS looks at rows whatever their deleted_at, so ids restored in the step
                ' above are not inserted a second time.
                sSQL = "INSERT into " & sJoinedTable & " (event_id, " & sFieldName & ", created_at, updated_at) SELECT " & CStr(iEventID) & ", " & CStr(oItemTemp.id) & ", NOW(), NOW() WHERE NOT EXISTS (SELECT id from " & sJoinedTable & " where event_id=" & CStr(iEventID) & " AND " & sFieldName & "=" & CStr(oItemTemp.id) & ")"
                If ExecuteNonQuery(sSQL, sErr, Nothing, Nothing, 0) < 0 Then
                    bSuccess = False
                    Exit For
                End If
            Next
        End If

        Return bSuccess
    End Function

    Public Function GetCompanies(ByRef sErr As String) As List(Of CompanyData) Implements XPressEntry.IXPressEntryCommonAPI.GetCompanies
        Dim sWhere As String = " companies.deleted_at IS NULL "
        Dim sOrder As String = "name ASC"


        Dim additionalFieldMapping As New AdditionalFieldMapping
        additionalFieldMapping.field_name = "user_count"
        additionalFieldMapping.query_alias = "user_count"
        ' user_count counts only live users of each company. The subquery refers to companies.id,
        ' so the main query must keep the table name companies.
        additionalFieldMapping.sSubQuery = "SELECT COUNT(users.id) from users WHERE users.deleted_at IS NULL AND users.company_id = companies.id "

        Dim results As List(Of BaseData) = GetList(GetType(CompanyData), sWhere, sOrder, sErr, -1, -1, additionalFieldMapping, Nothing)
        If results Is Nothing Then
            Return Nothing
        End If

        Return results.Cast(Of CompanyData).ToList
    End Function
    Public Function GetGroups(ByRef sErr As String) As List(Of GroupData) Implements XPressEntry.IXPressEntryCommonAPI.GetGroups
        Dim sWhere As String = " groups.deleted_at IS NULL "
        Dim sOrder As String = "name ASC"

        Dim additionalFieldMapping As New AdditionalFieldMapping
        additionalFieldMapping.field_name = "user_count"
        additionalFieldMapping.query_alias = "user_count"
        ' Counts live users through live memberships only, so a user linked by a soft-deleted
        ' membership is not counted.
        additionalFieldMapping.sSubQuery = "SELECT COUNT(users.id) from users inner join groups_users on groups_users.user_id=users.id WHERE groups_users.deleted_at IS NULL AND users.deleted_at IS NULL AND groups.id = groups_users.group_id "

        Dim results As List(Of BaseData) = GetList(GetType(GroupData), sWhere, sOrder, sErr, -1, -1, additionalFieldMapping, Nothing)
        If results Is Nothing Then
            Return Nothing
        End If

        Return results.Cast(Of GroupData).ToList
    End Function

    Public Function GetGroupUsers(ByRef sErr As String) As List(Of GroupUserData) Implements XPressEntry.IXPressEntryCommonAPI.GetGroupUsers
        Dim sWhere As String = " groups_users.deleted_at IS NULL "
        Dim sOrder As String = "created_at ASC"

        Dim results As List(Of BaseData) = GetList(GetType(GroupUserData), sWhere, sOrder, sErr, -1, -1, Nothing, Nothing)
        If results Is Nothing Then
            Return Nothing
        End If

        Return results.Cast(Of GroupUserData).ToList
    End Function

    Public Function GetUsersForGroups(lstGroupIDs As List(Of Integer), ByRef serr As String) As List(Of UserData) Implements XPressEntry.IXPressEntryCommonAPI.GetUsersForGroups
        Dim sWhere As String = " users.deleted_at IS NULL "
        Dim sOrder As String = "name ASC"

        Dim results As List(Of BaseData) = GetList(GetType(UserData), sWhere, sOrder, serr, -1, -1, Nothing, Nothing)
        If results Is Nothing Then
            Return Nothing
        End If

        Return results.Cast(Of UserData).ToList
    End Function

    Private Function GetZonesAdditionalFieldMapping() As AdditionalFieldMapping
        Dim additionalFieldMapping As New AdditionalFieldMapping
        additionalFieldMapping.field_name = "zone_occupancy"
        additionalFieldMapping.query_alias = "zone_occupancy"
        ' zone_occupancy counts live user_occupancy rows whose current zone is this zone.
        additionalFieldMapping.sSubQuery = "SELECT COUNT(id) from user_occupancy where user_occupancy.deleted_at IS NULL AND current_zone_id=zones.id"
        Return additionalFieldMapping
    End Function

    Public Function GetZones(ByRef sErr As String) As List(Of ZoneData) Implements XPressEntry.IXPressEntryCommonAPI.GetZones
        Dim sWhere As String = " zones.deleted_at IS NULL "
        Dim sOrder As String = "name ASC"

        Dim additionalFieldMapping As AdditionalFieldMapping = GetZonesAdditionalFieldMapping()

        Dim results As List(Of BaseData) = GetList(GetType(ZoneData), sWhere, sOrder, sErr, -1, -1, additionalFieldMapping, Nothing)
        If results Is Nothing Then
            Return Nothing
        End If

        Return results.Cast(Of ZoneData).ToList
    End Function

    Private Function GetEventActivities(iEventID As Integer, lstActivities As List(Of Integer), ByRef sErr As String) As DataTable
        Dim sWhere As String = ""
        ' The activity-id list is used only when iEventID is -1 and the list has items. Otherwise
        ' rows are filtered by event_id, so -1 with no list asks for event -1.
        If iEventID = -1 AndAlso lstActivities IsNot Nothing AndAlso lstActivities.Count > 0 Then
            Dim sIDCommas As String = ""
            For Each iActID As Integer In lstActivities
                sIDCommas = sIDCommas & CStr(iActID) & ","
            Next
            sIDCommas = sIDCommas.TrimEnd(","c)
            sWhere = " event_activities.id IN (" & sIDCommas & ") "

        Else
            sWhere = " event_id=" & iEventID
        End If


        Dim sSQL As String = ""
        If g_iConnType = DB_TYPES.SQLITE Then
            ' A missing user, or user id -1, shows as "Unknown (<badge_no>)", and a DENY with no
            ' user shows as "Not Found". The 'localtime' modifier reads timestamp as UTC and shows
            ' it in the server's time zone. Rows come newest first.
            sSQL = "SELECT event_activities.id,valid as Allowed, CASE WHEN users.id IS NULL or users.id = -1 THEN 'Unknown (' || badge_no || ')' ELSE user_name END as Name, users.employee_no as [Employee #], " & _
                            " CASE WHEN invalid_reason = 'DENY' and users.id IS NULL THEN 'Not Found' ELSE invalid_reason END As [Access Status], strftime('%m-%d-%Y %H:%M:%S',timestamp, 'localtime') as Time, CASE WHEN readers.id IS NOT NULL THEN readers.name ELSE '' END as Reader, CASE WHEN zones.id IS NOT NULL THEN zones.name ELSE '' END as Zone  " & _
                            " FROM event_activities LEFT JOIN users on users.id = event_activities.user_id AND users.deleted_at IS NULL LEFT JOIN zones on zones.id =event_activities.zone_id AND zones.deleted_at IS NULL LEFT JOIN readers on readers.id =event_activities.reader_id AND readers.deleted_at IS NULL  " & _
                            " WHERE event_activities.deleted_at IS NULL AND " & sWhere & " ORDER BY timestamp DESC"

        ElseIf g_iConnType = DB_TYPES.SQLSERVER Then
            ' Every row is shifted by the server's present UTC offset, whatever offset was in
            ' effect when the scan was stored.
            sSQL = "SELECT event_activities.id,valid as Allowed, CASE WHEN users.id IS NULL or users.id = -1 THEN 'Unknown (' || badge_no || ')' ELSE user_name END as Name, users.employee_no as [Employee #], " & _
                            " CASE WHEN invalid_reason = 'DENY' and users.id IS NULL THEN 'Not Found' ELSE invalid_reason END As [Access Status], CONVERT(datetime, SWITCHOFFSET(CONVERT(datetimeoffset,timestamp), DATENAME(TzOffset, SYSDATETIMEOFFSET())))  As Time, CASE WHEN readers.id IS NOT NULL THEN readers.name ELSE '' END as Reader, CASE WHEN zones.id IS NOT NULL THEN zones.name ELSE '' END as Zone  " & _
                            " FROM event_activities LEFT JOIN users on users.id = event_activities.user_id AND users.deleted_at IS NULL LEFT JOIN zones on zones.id =event_activities.zone_id AND zones.deleted_at IS NULL LEFT JOIN readers on readers.id =event_activities.reader_id AND readers.deleted_at IS NULL  " & _
                            " WHERE event_activities.deleted_at IS NULL AND " & sWhere & " ORDER BY timestamp DESC"
        End If

        Dim dt = GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
        dt.TableName = "event_activities"

        Return dt

    End Function
    Public Function ListEventActivities(iEventID As Integer, ByRef sErr As String) As DataTable Implements XPressEntry.IXPressEntryCommonAPI.ListEventActivities
        Return GetEventActivities(iEventID, Nothing, sErr)
    End Function
    Public Function ListSpecificEventActivities(lst As List(Of Integer), ByRef sErr As String) As DataTable Implements XPressEntry.IXPressEntryCommonAPI.ListSpecificEventActivities
        Return GetEventActivities(-1, lst, sErr)
    End Function

    Private Function QueryHealthCheckHistory(lstActFormID As List(Of Integer), ByRef sErr As String, ByVal dtTo As DateTime, ByVal dtFrom As DateTime, Optional iUserID As Integer = -1, Optional iCompanyID As Integer = -1, Optional iReaderID As Integer = -1, Optional bAccessGrantedOnly As Boolean = False, Optional bShowDeleted As Boolean = False) As DataTable
        'Get badge_activity for each fieldID selected
        If lstActFormID IsNot Nothing AndAlso lstActFormID.Count > 0 Then
            ' The inner query gives one column per form field, named response_value_<id>, holding
            ' that field's response for the scan. The outer query keeps scans with at least one
            ' non-null response. The alias on the derived table is needed because SQL Server
            ' rejects an unnamed one.
            Dim sSQL As String = "SELECT * FROM (" +
                       "select ba.user_id, ba.timestamp, users.last_name, users.first_name, c.name as company_name, r.name as reader_name, "

            For Each iFormID As Integer In lstActFormID
                sSQL += "(SELECT value FROM form_field_responses WHERE badge_activity_id = ba.id AND activity_form_field_id = " & iFormID & " ) as response_value_" & iFormID

                If iFormID <> lstActFormID.Last Then
                    sSQL += ","
                End If
            Next
            sSQL += " FROM badge_activities ba 
                     LEFT JOIN users On users.id = ba.user_id
                     LEFT JOIN companies c ON c.id = users.company_id
                     LEFT JOIN readers r ON r.id = ba.reader_id 
                     WHERE (1=1)"

            ' Either date at or before 2 Jan 1970 means no date range; both must be later for the
            ' filter to apply. Each bound is widened to a whole local day and then turned into
            ' UTC. At UTC-5, midnight of dtFrom becomes 05:00 UTC that day, and 23:59:59 of dtTo
            ' becomes 04:59:59 UTC the next day. The comparisons are strict, so a timestamp
            ' exactly on a bound is left out.
            If dtTo > #1/2/1970# And dtFrom > #1/2/1970# Then
                sSQL += " And ba.timestamp > '" & New DateTime(dtFrom.Year, dtFrom.Month, dtFrom.Day).ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss.FFF") & "'"
                sSQL += " AND ba.timestamp < '" & New DateTime(dtTo.Year, dtTo.Month, dtTo.Day, 23, 59, 59).ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss.FFF") & "'"
            End If
            'each of the overall filters can be added by simply 'AND fieldname=myvalue' to where clause
            If iUserID > 0 Then
                sSQL += " AND ba.user_id = " & iUserID
            End If

            If iCompanyID > 0 Then
                sSQL += " AND users.company_id= " & iCompanyID
            End If

            If iReaderID > 0 Then
                sSQL += " AND ba.reader_id= " & iReaderID
            End If

            If bAccessGrantedOnly Then
                sSQL += " AND ba.entry_granted <> 0 "
            End If

            ' These tests are on LEFT JOINed tables, so a scan with no matching user, company or
            ' reader still passes, since the joined deleted_at is then NULL.
            If bShowDeleted = False Then
                sSQL += " AND c.deleted_at IS NULL AND r.deleted_at IS NULL AND users.deleted_at IS NULL"
            End If


            sSQL += ") as test WHERE ("

            For Each iFormID As Integer In lstActFormID
                sSQL += "response_value_" & iFormID & " IS NOT NULL"

                If iFormID <> lstActFormID.Last Then
                    sSQL += " OR "
                End If
            Next

            sSQL += ") "

            sSQL += " Order By timestamp DESC"

            Dim dt = GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
            dt.TableName = "health_check_history"

            Return dt
        Else
            ' An empty or missing field list returns Nothing with this message and runs no query.
            sErr = "There are no fields to display"
        End If

        Return Nothing
    End Function

    Public Function GetHealthCheckHistory(lstActFormID As List(Of Integer), ByRef sErr As String, ByVal dtTo As DateTime, ByVal dtFrom As DateTime, Optional iUserID As Integer = -1, Optional iCompanyID As Integer = -1, Optional iReaderID As Integer = -1, Optional bAccessGrantedOnly As Boolean = False, Optional bShowDeleted As Boolean = False) As DataTable Implements XPressEntry.IXPressEntryCommonAPI.GetHealthCheckHistory
        Return QueryHealthCheckHistory(lstActFormID, sErr, dtTo, dtFrom, iUserID, iCompanyID, iReaderID, bAccessGrantedOnly, bShowDeleted)

    End Function

    Private Function QueryActivityFormFields(bRetrieveDeletedAtForms As Boolean, ByRef sErr As String) As DataTable
        Dim sSQL As String = "SELECT id, name, prompt, input_field_type from activity_form_fields"

        If bRetrieveDeletedAtForms = False Then
            sSQL += " WHERE deleted_at is NULL"
        End If

        Dim dt = GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
        If dt IsNot Nothing Then
            dt.TableName = "health_check_history"
        End If

        Return dt
    End Function

    Public Function GetActivityFormFields(bRetrieveDeletedAtForms As Boolean, ByRef sErr As String) As DataTable Implements XPressEntry.IXPressEntryCommonAPI.GetActivityFormFields
        Return QueryActivityFormFields(bRetrieveDeletedAtForms, sErr)
    End Function

    ''' <summary>
    ''' Tells every connected client except the caller that the event changed. client stays Nothing
    ''' when there is no operation context, and then every client is told.
    ''' </summary>
    Public Sub EventModified(iEventID As Integer) Implements XPressEntry.IXPressEntryAPICallbacks.EventModified
        WriteLog("EventModified", LOG_TYPE.INFORMATION, LOG_SOURCE.Service)
        Dim client As XPressEntry.IXPressEntryAPICallbacks = Nothing
        If ServiceModel.OperationContext.Current IsNot Nothing Then
            client = ServiceModel.OperationContext.Current.GetCallbackChannel(Of XPressEntry.IXPressEntryAPICallbacks)()
        End If
        For Each clientKP As KeyValuePair(Of String, XPressEntry.IXPressEntryAPICallbacks) In connectedClients.Values
            ' A failing callback is ignored so that one dropped client does not stop the others
            ' from being told.
            Try
                If clientKP.Value IsNot client Then
                    CType(clientKP.Value, XPressEntry.IXPressEntryEventsCallbacks).EventModified(iEventID)
                End If
            Catch ex As Exception
            End Try
        Next
        ' Runs even when every callback failed.
        UpdateCachedVersionsResponse()
        RaiseEvent OnEventModified(iEventID)
    End Sub


    Public Sub NewHealthCheckActivity() Implements XPressEntry.IXPressEntryAPICallbacks.NewHealthCheckActivity
        WriteLog("NewHealthCheckActivity", LOG_TYPE.INFORMATION, LOG_SOURCE.Service)

    End Sub

    ''' <summary>
    ''' Throws InvalidLicenseException when the licence check fails, so no instance exists without a
    ''' licence. The other constructor runs this first.
    ''' </summary>
    Public Sub New()
        oXPReportsService = Nothing
        m_tmrLogLimits = Nothing
        m_tmrUserAccessReset = Nothing
        o_iActivityTimerSendingLock = New Object
        iActivityTimerSending = 50
        o_iImportActivityTimerSendingLock = New Object
        iImportActivityTimerSending = 50
        m_LetsEncryptScheduledTimer = Nothing
        If Not LicenseCheckService() Then
            WriteLog("XPressEntry is NOT Licensed", LOG_TYPE.Error, LOG_SOURCE.Service)
            Throw New InvalidLicenseException("XPressEntry is NOT Licensed")
        End If
    End Sub

    Public Sub New(Logger As WriteLogDelegate, sConnString As String, iConnType As Integer)
        Me.New()
        ' Settings saved by an earlier build are copied in once. The flag, saved right after,
        ' stops later starts from copying them again.
        If Not My.Settings.SettingsUpdated Then
            My.Settings.Upgrade()
            My.Settings.SettingsUpdated = True
            My.Settings.Save()
        End If
        m_Logger = Logger
        modDatabase.m_writeLogDelegate = Logger
        If modDatabaseXPE.modDatabaseUpdateSplashStatusCallback Is Nothing Then
            modDatabaseXPE.modDatabaseUpdateSplashStatusCallback = AddressOf UpdateSplashStatus
        End If

        ' A failure while formatting the settings is ignored so that logging cannot stop startup.
        Try
            WriteLog("Initial Server Settings: " & modServiceOnly.SettingsToString(), LOG_TYPE.INFORMATION, LOG_SOURCE.Service)
        Catch ex As Exception
        End Try

        Dim sErr As String = ""
        Dim bFailed As Boolean = True
        Try
            ' Opening and closing a connection surfaces connection errors before the settings are
            ' read. Any exception lands in sErr and leaves bFailed True.
            Dim oDb As New cDb(g_sConn, cDb.GetDbConnNameType(g_iConnType))
            Using oConn As DbConnection = oDb.CreateDbConnection(sErr)
                oConn.Open()
                oConn.Close()
            End Using
            bFailed = Not modServiceOnly.TrySettingsOnce(sErr)
            LogQueueHandler.SetLogProcessedHandler(AddressOf ServerLogActivity, oDb, g_sPathData)
        Catch ex As Exception
            sErr = GetExceptionText(ex, 25)
        End Try

        Dim iMaxDBVersion As Integer = 0
        Dim iDBVersion As Integer = 0
        If modXpressEntry.g_Settings Is Nothing Then
            bFailed = True
        Else
            iMaxDBVersion = modDatabaseXPE.GetMaxDBVersion()
            iDBVersion = modXpressEntry.g_Settings.DBVersion
        End If

        If bFailed Then
            WriteLog("Error Connecting to DB: " & sErr, LOG_TYPE.Error, LOG_SOURCE.Service)
        ElseIf iDBVersion <> iMaxDBVersion Then
            WriteLog("Database Migration is Needed: " & CStr(iDBVersion) & " => " & CStr(iMaxDBVersion), LOG_TYPE.Error, LOG_SOURCE.Service)
            bFailed = True
        End If

        ' Construction throws on a failed connection, missing settings or a version mismatch, so a
        ' host never gets an instance without a usable database.
        If bFailed Then
            Throw New Exception("Database Connection Failure: " & sErr)
        End If

        ' g_UDF is shared, so it is replaced under g_UDFLockObject.
        SyncLock g_UDFLockObject
            g_UDF = modDatabaseXPE.GetListOfUDFs(Nothing, Nothing)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Always writes to the database log. The delegate from the second constructor is also called
    ''' when one was given.
    ''' </summary>
    Public Sub WriteLog(sMsg As String, iType As LOG_TYPE, iSource As LOG_SOURCE)
        modXpressEntry.AddToAppSpecificDatabaseLog(sMsg, iType, iSource)
        If m_Logger IsNot Nothing Then
            m_Logger.Invoke(sMsg, iType, iSource)
        End If
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If

        End If
        Me.disposedValue = True
    End Sub


    ' Code van Visual Basic om correct een Dispose-methode te implementeren.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public Event OnSyncStatusChange As XPressEntry.IXPressEntryAPI.OnSyncStatusChangeEventHandler Implements XPressEntry.IXPressEntryAPI.OnSyncStatusChange
    Public Event OnAlertEvents As XPressEntry.IXPressEntryAPI.OnAlertEventsEventHandler Implements XPressEntry.IXPressEntryAPI.OnAlertEvents
    Public Event OnDataManagerLoggedEvent As XPressEntry.IXPressEntryAPI.OnDataManagerLoggedEventEventHandler Implements XPressEntry.IXPressEntryAPI.OnDataManagerLoggedEvent
    Public Event OnZoneOccupanciesChanged As XPressEntry.IXPressEntryAPI.OnZoneOccupanciesChangedEventHandler Implements XPressEntry.IXPressEntryAPI.OnZoneOccupanciesChanged

End Class
