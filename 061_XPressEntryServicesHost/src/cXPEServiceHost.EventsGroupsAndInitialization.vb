' Serves one part of the service host's API: it checks whether the caller may edit data, saves
' events along with their group, user, zone and company links, lists companies, groups,
' memberships, users and zones with computed counts, and builds questionnaire-history and
' form-field tables. After an event is saved, its id is pushed to every other connected client
' through their callback channels, and the class raises its own event. The constructors check the
' license, run a one-time settings upgrade, wire up logging, verify the database connection and
' schema version, and then load user-defined fields. WriteLog sends every message to the database
' log and to an optional delegate.
Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Threading
Imports System.Timers
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Encryption
Imports Ralvaria.Utilities.Logging
Imports XPressEntry
Imports XPressReportsBackend


Partial Public Class cXPEServiceHost

    'XPressReports

#Region "Log Limits Timer"

#End Region


#Region "Access Reset Timer"
#End Region

#Region "IDisposable Support"

    ' This code added by Visual Basic to correctly implement the disposable pattern.
#End Region

#Region "Events - RFID Activity, Start/Stop Scanning, Sync Status Change, Event Modified, Location Change"

#End Region

#Region "Start Of Internals - Badge Team Foundational Code for demonstration purposes only"

    Private iActivityTimerSending As Integer = 50

    Private iImportActivityTimerSending As Integer = 50

#End Region

#Region "Lets Encrypt Timer"
#End Region


    'Global User Defined Fields


    Private Function CanLoginEditData(ByRef sErr As String, Optional bd As BaseData = Nothing) As Boolean

        'if not a network request return TRUE --- Internals need no control 
        If OperationContext.Current Is Nothing Then
            ' With no operation context, the call came from inside the process rather than through
            ' a service channel, so no role check applies.
            Return True
        End If

        ' A missing role record means the caller is refused, and sErr carries the reason.
        Dim roleData As LoggedInUserRoleData = GetLoggedInRole()
        If roleData Is Nothing Then
            sErr = "Could Not Retrieve Current Login"
            Return False
        End If

        ' CanEdit is the basic gate, and sErr is set only when it refuses. Later checks run only
        ' if it allows.
        Dim bGood As Boolean = roleData.CanEdit

        If bGood = False Then
            sErr = "Current Login Cannot Edit Data"
        End If

        'ok the basic role allows you to edit data
        'now assure that you are not editing a specific user account to a role you cannot modify
        If bGood AndAlso bd IsNot Nothing AndAlso TypeOf bd Is UserData Then

            ' Editing a user record adds a second check. It looks up the role tied to that user's
            ' non-deleted login, and the role must also be non-deleted.
            Dim dc As DataRowCollection = GetDataRowsBySQL("
        SELECT r.* FROM logins l 
        inner join roles r on l.role_id = r.id
        where l.deleted_at is null 
        and r.deleted_at is null 
        and l.user_id = " & bd.id, Nothing, Nothing, sErr, -1)
            ' The role check runs only when exactly one row comes back. With zero or several rows,
            ' the CanEdit result stands.
            If dc IsNot Nothing AndAlso dc.Count = 1 Then
                Dim logrole As New RoleData(dc(0))
                ' The role-specific check replaces the earlier result, so it can turn an allowed
                ' edit into a refusal.
                bGood = CheckLoginEditPrivilegesOnRole(sErr, logrole)
            End If

        End If
        Return bGood

    End Function
    Public Function SaveEvent(ByRef ev As EventData, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.SaveEvent


        Dim bGood As Boolean = False
        Dim ev_id As Integer = -1

        ' No record is passed, so only the basic CanEdit check applies to events.
        If CanLoginEditData(sErr) = False Then
            Return False
        End If


        ' The time is converted to UTC and stored with an unspecified kind. A DateTime whose kind
        ' is Local or Unspecified is treated as local time here. For example, 09:00 at UTC-5
        ' becomes 14:00.
        ev.start_time = New DateTime(ev.start_time.ToUniversalTime.Ticks, DateTimeKind.Unspecified)

        ev.end_time = New DateTime(ev.end_time.ToUniversalTime.Ticks, DateTimeKind.Unspecified)

        ' ev_id receives the generated key when UpdateOrCreate inserts a new row.
        bGood = UpdateOrCreate(Of EventData)(ev, sErr, ev_id, Nothing, Nothing)

        If bGood Then
            ' An id of -1 marks a new event. The generated id is written back into the ByRef event
            ' so that the caller and the join-table updates use it.
            If ev.id = -1 Then
                ev.id = ev_id
            End If

            ' The join tables are synced in the order groups, users, zones, companies. Each step
            ' runs only if the previous one succeeded.
            bGood = UpdateEventJoinTableFromList(ev.id, ev.groups, "events_groups", "group_id", sErr)
            If bGood Then
                bGood = UpdateEventJoinTableFromList(ev.id, ev.users, "events_users", "user_id", sErr)
            End If
            If bGood Then
                bGood = UpdateEventJoinTableFromList(ev.id, ev.zones, "events_zones", "zone_id", sErr)
            End If
            If bGood Then
                bGood = UpdateEventJoinTableFromList(ev.id, ev.companies, "events_companies", "company_id", sErr)
            End If
        End If


        ' The Finally block makes EventModified run even when the save failed. In that case ev.id
        ' can still be -1.
        Try
            Return bGood
        Finally
            EventModified(ev.id)
        End Try
    End Function
    ''' <summary>
    ''' Keeps a soft-delete join table in line with a list. It marks rows for missing ids as
    ''' deleted, restores deleted rows for listed ids, and then inserts pairs that have no row yet.
    ''' </summary>
    Private Function UpdateEventJoinTableFromList(iEventID As Integer, dataList As IEnumerable(Of BaseData), sJoinedTable As String, sFieldName As String, ByRef sErr As String) As Boolean

        Dim sSQL As String = ""

        Dim bGood As Boolean = True

        'first set all to deleted based on not in list
        Dim sAllIDs As String = ""
        ' Builds the id list for the IN clauses. Items with ids 3 and 7 give "3,7".
        For Each d As BaseData In dataList
            sAllIDs &= d.id & ","
        Next
        sAllIDs = sAllIDs.TrimEnd(",")

        ' An empty list becomes "-1" so that the SQL stays valid. NOT IN (-1) then soft-deletes
        ' every active link for the event.
        If String.IsNullOrEmpty(sAllIDs) Then
            sAllIDs = "-1"
        End If

        'unset any in table which are not in list
        sSQL = "UPDATE " & sJoinedTable & " set deleted_at=NOW(),updated_at=NOW() where deleted_at IS NULL AND event_id=" & iEventID & " AND " & sFieldName & " NOT IN (" & sAllIDs & ")"

        ' A negative row count is treated as failure, while zero affected rows is a normal result.
        Dim l_AffectedRows As Integer = ExecuteNonQuery(sSQL, sErr, Nothing, Nothing, 0)

        If l_AffectedRows < 0 Then
            bGood = False
        End If

        'set any existing as not deleted now - in case added again
        If bGood Then

            ' Revives rows that were soft-deleted earlier for ids that are back in the list, so no
            ' duplicate row is inserted for them.
            sSQL = "UPDATE " & sJoinedTable & " set deleted_at=NULL,updated_at=NOW() where deleted_at IS NOT NULL AND event_id=" & iEventID & " AND " & sFieldName & " IN (" & sAllIDs & ")"

            l_AffectedRows = ExecuteNonQuery(sSQL, sErr, Nothing, Nothing, 0)
            If l_AffectedRows < 0 Then bGood = False

        End If

        If bGood Then
            'insert where not existign already
            For Each g As BaseData In dataList

                ' The insert happens only when no row at all, deleted or not, exists for the pair.
                ' Because the step before revived deleted rows, each listed id ends up with
                ' exactly one active link.
                sSQL = "INSERT into " & sJoinedTable & " (event_id, " & sFieldName & ", created_at, updated_at) " & " SELECT " & iEventID & ", " & g.id & ", NOW(), NOW() WHERE NOT EXISTS (SELECT id from " & sJoinedTable & " where event_id=" & iEventID & " AND " & sFieldName & "=" & g.id & ")"

                l_AffectedRows = ExecuteNonQuery(sSQL, sErr, Nothing, Nothing, 0)
                If l_AffectedRows < 0 Then
                    bGood = False
                    ' Stops at the first failed insert. Rows already written stay.
                    Exit For
                End If

            Next
        End If


        Return bGood
    End Function


    Public Function GetCompanies(ByRef sErr As String) As List(Of CompanyData) Implements IXPressEntryCommonAPI.GetCompanies
        WriteLog("GetCompanies", LOG_TYPE.INFORMATION, LOG_SOURCE.API)

        Dim SQLWhere As String = " companies.deleted_at IS NULL "
        Dim sSQLOrderByClause As String = "name ASC"

        ' Adds a computed user_count column. The subquery is tied to each company row and counts
        ' its non-deleted users.
        Dim afm As New AdditionalFieldMapping
        afm.field_name = "user_count"
        afm.query_alias = "user_count"
        afm.sSubQuery = "SELECT COUNT(users.id) from users WHERE users.deleted_at IS NULL AND users.company_id = companies.id "

        Dim lst As New List(Of CompanyData)
        Dim dataList As List(Of BaseData) = GetList(GetType(CompanyData), SQLWhere, sSQLOrderByClause, sErr, -1, -1, afm, Nothing, Nothing)

        ' Nothing is passed through to the caller to signal a failed query.
        If dataList Is Nothing Then
            Return Nothing
        Else
            ' Cast throws if any item is not a CompanyData.
            Return dataList.Cast(Of CompanyData).ToList()
        End If


    End Function
    Public Function GetGroups(ByRef sErr As String) As List(Of GroupData) Implements IXPressEntryCommonAPI.GetGroups
        WriteLog("GetGroups", LOG_TYPE.INFORMATION, LOG_SOURCE.API)

        Dim SQLWhere As String = " groups.deleted_at IS NULL "
        Dim sSQLOrderByClause As String = "name ASC"


        Dim afm As New AdditionalFieldMapping
        Dim o As Type = GetType(CompanyData)
        afm.field_name = "user_count"
        afm.query_alias = "user_count"
        ' Counts the users linked through active group memberships. A user is counted once for
        ' each active membership row in that group.
        afm.sSubQuery = "SELECT COUNT(users.id) from users inner join groups_users on groups_users.user_id=users.id WHERE groups_users.deleted_at IS NULL AND users.deleted_at IS NULL AND groups.id = groups_users.group_id "


        Dim lst As New List(Of GroupData)
        Dim dataList As List(Of BaseData) = GetList(GetType(GroupData), SQLWhere, sSQLOrderByClause, sErr, -1, -1, afm, Nothing, Nothing)

        If dataList Is Nothing Then
            Return Nothing
        Else
            Return dataList.Cast(Of GroupData).ToList()
        End If


    End Function
    Public Function GetGroupUsers(ByRef sErr As String) As List(Of GroupUserData) Implements IXPressEntryCommonAPI.GetGroupUsers
        WriteLog("GetGroupUsers", LOG_TYPE.INFORMATION, LOG_SOURCE.API)

        ' Returns only active memberships, oldest first.
        Dim SQLWhere As String = " groups_users.deleted_at IS NULL "
        Dim sSQLOrderByClause As String = "created_at ASC"

        Dim lst As New List(Of GroupUserData)
        Dim dataList As List(Of BaseData) = GetList(GetType(GroupUserData), SQLWhere, sSQLOrderByClause, sErr, -1, -1, Nothing, Nothing, Nothing)

        If dataList Is Nothing Then
            Return Nothing
        Else
            Return dataList.Cast(Of GroupUserData).ToList()
        End If


    End Function

    Public Function GetUsersForGroups(lstGroupIDs As List(Of Integer), ByRef serr As String) As List(Of UserData) Implements IXPressEntryCommonAPI.GetUsersForGroups
        WriteLog("GetUsersForGroups", LOG_TYPE.INFORMATION, LOG_SOURCE.API)

        ' The group ids are joined into the IN list, so [2, 5] becomes "IN (2,5)". Because of the
        ' IN subquery, a user in several of the groups is returned only once.
        Dim SQLWhere As String = " users.deleted_at IS NULL AND users.id IN (SELECT groups_users.user_id FROM groups_users WHERE groups_users.deleted_at IS NULL AND groups_users.group_id IN (" & String.Join(",", lstGroupIDs) & ")) "
        Dim sSQLOrderByClause As String = "last_name ASC, first_name ASC"

        Dim lst As New List(Of UserData)

        Dim dataList As List(Of BaseData) = GetList(GetType(UserData), SQLWhere, sSQLOrderByClause, serr, -1, -1, Nothing, Nothing, Nothing)

        If dataList Is Nothing Then
            Return Nothing
        Else
            Return dataList.Cast(Of UserData).ToList()
        End If


    End Function
    ''' <summary>
    ''' Builds the mapping used by GetZones. It counts non-deleted user_occupancy rows whose
    ''' current_zone_id matches the zone and skips rows whose joined user is deleted.
    ''' </summary>
    Private Function GetZonesAdditionalFieldMapping() As AdditionalFieldMapping

        Dim afm As New AdditionalFieldMapping
        afm.field_name = "zone_occupancy"
        afm.query_alias = "zone_occupancy"
        afm.sSubQuery = "SELECT COUNT(uo.id) from user_occupancy uo inner join users u on u.id = uo.id where uo.deleted_at IS NULL AND u.deleted_at is NULL AND current_zone_id=zones.id"

        Return afm

    End Function
    Public Function GetZones(ByRef sErr As String) As List(Of ZoneData) Implements IXPressEntryCommonAPI.GetZones
        Dim SQLWhere As String = " zones.deleted_at IS NULL "
        Dim sSQLOrderByClause As String = "name ASC"

        Dim afm As AdditionalFieldMapping = GetZonesAdditionalFieldMapping()


        Dim lst As New List(Of ZoneData)
        Dim dataList As List(Of BaseData) = GetList(GetType(ZoneData), SQLWhere, sSQLOrderByClause, sErr, -1, -1, afm, Nothing, Nothing)

        If dataList Is Nothing Then
            Return Nothing
        Else
            Return dataList.Cast(Of ZoneData).ToList()
        End If


    End Function


    'Event Operations

    Public Function ListEventActivities(iEventID As Integer, ByRef sErr As String) As DataTable Implements IXPressEntryAPI.ListEventActivities

        ' Passing -1 and Nothing asks GetEventActivities for one event with no id list.
        Return GetEventActivities(iEventID, Nothing, sErr)

    End Function

    Public Function ListSpecificEventActivities(lst As List(Of Integer), ByRef sErr As String) As DataTable Implements IXPressEntryAPI.ListSpecificEventActivities

        ' Passes no event id (-1) together with the given id list.
        Return GetEventActivities(-1, lst, sErr)

    End Function

    ''' <summary>
    ''' Pivots form responses into one row per badge activity, with one response column per form
    ''' field id. An outer filter keeps rows that have at least one response. For ids 4 and 9, the
    ''' columns are response_value_4 and response_value_9, and a row is kept if either is not null.
    ''' </summary>
    Private Function QueryQuestionnaireHistory(lstActFormID As List(Of Integer), ByRef sErr As String, dtTo As DateTime, dtFrom As DateTime, Optional iUserID As Integer = -1, Optional iCompanyID As Integer = -1, Optional iReaderID As Integer = -1, Optional bAccessGrantedOnly As Boolean = False, Optional bShowDeleted As Boolean = False) As DataTable

        If Not (lstActFormID Is Nothing OrElse lstActFormID.Count <= 0) Then

            Dim sSQL As String
            sSQL = "SELECT * FROM ("

            sSQL += "select ba.user_id, ba.timestamp, users.last_name, users.first_name, c.name as company_name, r.name as reader_name, "
            For Each i As Integer In lstActFormID
                sSQL += "(SELECT value FROM form_field_responses WHERE badge_activity_id = ba.id AND activity_form_field_id = " & i & " ) as response_value_" & i

                ' A comma is placed between the subquery columns, but not after the one for the
                ' list's last id.
                If i <> lstActFormID.Last Then
                    sSQL += ","
                End If

            Next
            ' LEFT JOINs keep activities whose user, company or reader row is missing. Their name
            ' columns come back null.
            sSQL += " FROM badge_activities ba 
                     LEFT JOIN users On users.id = ba.user_id
                     LEFT JOIN companies c ON c.id = users.company_id
                     LEFT JOIN readers r ON r.id = ba.reader_id 
                     WHERE (1=1)"

            'first time constraint 1
            If dtTo > #1970-01-02# And dtFrom > #1970-01-02# Then
                ' The start is local midnight of dtFrom and the end is 23:59:59 of dtTo, both
                ' converted to UTC. The comparisons are strict, so the exact boundary instants are
                ' excluded.
                sSQL += " And ba.timestamp > '" & New DateTime(dtFrom.Year, dtFrom.Month, dtFrom.Day).ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss.FFF") & "'"
                sSQL += " AND ba.timestamp < '" & New DateTime(dtTo.Year, dtTo.Month, dtTo.Day, 23, 59, 59).ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss.FFF") & "'"
            End If

            'second optional constraint
            If iUserID > 0 Then
                sSQL += " AND ba.user_id = " & iUserID
            End If

            If iCompanyID > 0 Then
                sSQL += " AND users.company_id= " & iCompanyID
            End If


            If iReaderID > 0 Then
                sSQL += " AND ba.reader_id= " & iReaderID
            End If

            'third optional constraint
            If bAccessGrantedOnly Then
                sSQL += " AND ba.entry_granted <> 0 "
            End If

            'forth optional constraint
            If bShowDeleted = False Then
                ' The deleted_at tests also pass when a LEFT JOIN found no row, so activities
                ' without a company or reader are still kept.
                sSQL += " AND c.deleted_at IS NULL AND r.deleted_at IS NULL AND users.deleted_at IS NULL"
            End If


            ' The query is wrapped as a derived table so that the outer WHERE can refer to the
            ' response_value_ aliases.
            sSQL += ") as test WHERE ("
            For Each i As Integer In lstActFormID
                sSQL += "response_value_" & i & " IS NOT NULL"

                If i <> lstActFormID.Last Then
                    sSQL += " OR "
                End If

            Next

            sSQL += ") "

            sSQL += " Order By timestamp DESC"


            Dim dt As DataTable = GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)

            ' If the query fails, the function ends without a Return and so returns Nothing,
            ' leaving sErr as set by GetDataTableBySQL.
            If dt IsNot Nothing Then
                dt.TableName = "health_check_history"

                Return dt
            End If


        Else
            ' A Nothing or empty id list gives no query and returns this message.
            sErr = "There are no fields to display"
            Return Nothing
        End If

    End Function

    Public Function GetQuestionnaireHistory(lstActFormID As List(Of Integer), ByRef sErr As String, dtTo As DateTime, dtFrom As DateTime, Optional iUserID As Integer = -1, Optional iCompanyID As Integer = -1, Optional iReaderID As Integer = -1, Optional bAccessGrantedOnly As Boolean = False, Optional bShowDeleted As Boolean = False) As DataTable Implements IXPressEntryCommonAPI.GetQuestionnaireHistory

        Return QueryQuestionnaireHistory(lstActFormID, sErr, dtTo, dtFrom, iUserID, iCompanyID, iReaderID, bAccessGrantedOnly, bShowDeleted)

    End Function

    'Questionnaire
    Private Function QueryActivityFormFields(bRetrieveDeletedAtForms As Boolean, ByRef sErr As String) As DataTable

        'Query DB for based on deleted_at
        Dim sSQL As String = "SELECT id, name, prompt, input_field_type from activity_form_fields"

        ' Deleted form fields are included only on request.
        If bRetrieveDeletedAtForms = False Then
            sSQL += " WHERE deleted_at is NULL"
        End If

        Dim dt As DataTable = GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)

        If dt IsNot Nothing Then
            dt.TableName = "health_check_history"

        End If

        Return dt
    End Function

    Public Function GetActivityFormFields(bRetrieveDeletedAtForms As Boolean, ByRef sErr As String) As DataTable Implements IXPressEntryCommonAPI.GetActivityFormFields

        Return QueryActivityFormFields(bRetrieveDeletedAtForms, sErr)

    End Function

    Public Sub EventModified(iEventID As Integer) Implements IXPressEntryAPICallbacks.EventModified
        WriteLog("EventModified", LOG_TYPE.INFORMATION, LOG_SOURCE.API)

        Dim oCurrentClient As IXPressEntryAPICallbacks = Nothing

        ' Gets the calling client's callback channel so that the client is not notified of its own
        ' change. Internal calls have no context, so every client is notified.
        If OperationContext.Current IsNot Nothing Then 'Has to be a client calling the operation
            oCurrentClient = OperationContext.Current.GetCallbackChannel(Of IXPressEntryAPICallbacks)()
        End If

        For Each oKVP As KeyValuePair(Of String, IXPressEntryAPICallbacks) In connectedClients.Values
            Try

                ' The check compares references, so only the exact channel object of the caller is
                ' skipped.
                If oKVP.Value IsNot oCurrentClient Then
                    ' A closed channel throws here, and the error is swallowed.
                    oKVP.Value.EventModified(iEventID)

                End If
            Catch ex As Exception
            End Try
        Next

        ' -- Increase Data version for clients efficient caching --'
        UpdateCachedVersionsResponse()
        ' -- End --'

        RaiseEvent OnEventModified(iEventID)
    End Sub

    ''' <summary>
    ''' Only writes a log entry. Nothing else happens on this call.
    ''' </summary>
    Public Sub NewQuestionnaireActivity() Implements IXPressEntryCommonAPI.NewQuestionnaireActivity
        WriteLog("NewQuestionnaireActivity", LOG_TYPE.INFORMATION, LOG_SOURCE.API)

    End Sub

#Region "Initialization"

    Public Sub New()
        ' The license check runs before any other setup, and a failure throws, so no instance is
        ' returned.
        If Not LicenseCheckService() Then

            WriteLog("XPressEntry is NOT Licensed", LOG_TYPE.ERROR, LOG_SOURCE.API)
            Throw New InvalidLicenseException("XPressEntry is NOT Licensed")
        End If
    End Sub

    '''' <summary>
    '''' Creates a new instance of the <see cref="cXPEServiceHost"/> class.
    '''' </summary>
    '''' <param name="Logger">An instance of a delegate which can be used to handle logging.</param>
    '''' <param name="sConnString">The database connection string.</param>
    '''' <param name="iConnType">The database type as per DB_TYPES enum.</param>
    '''' <exception cref="Exception">Invalid Licenses always throw new instance of class creating exception.</exception>
    Public Sub New(Logger As WriteLogDelegate, sConnString As String, iConnType As Integer)
        ' Calling the parameterless constructor first makes the license check come before any
        ' settings or database work.
        Me.New()
        '' --- Read System Settings - set upgrade flag first time -- 
        ''-- Migration Q1 -2024 -- ''
        If My.Settings.SettingsUpdated = False Then
            ' Upgrade brings settings forward from the previous install. The flag is saved, so
            ' this runs only once.
            My.Settings.Upgrade()
            My.Settings.SettingsUpdated = True
            My.Settings.Save()
        End If
        ' The logger is stored both for WriteLog and for the database module, so database-layer
        ' messages reach the same delegate.
        m_Logger = Logger
        modDatabase.m_writeLogDelegate = Logger
        'Initialize the database
        If modDatabaseXPE.modDatabaseSplashLogCallback Is Nothing Then
            ' The callback is assigned only if none is set yet, so a callback set earlier is kept.
            modDatabaseXPE.modDatabaseSplashLogCallback = AddressOf SplashAndLogStatus
        End If
        ' A failure while formatting or writing the settings log is ignored so that it cannot stop
        ' construction.
        Try
            WriteLog("Initial Server Settings: " + SettingsToString(), LOG_TYPE.INFORMATION, LOG_SOURCE.API)
        Catch ex As Exception

        End Try

        Dim sErr As String = ""
        Dim bDBConnFail As Boolean = True
        Try

            'check connection
            Dim Db As New cDb(modDatabase.g_sConn, cDb.GetDbConnNameType(modDatabase.g_iConnType))
            ' Opening and closing a connection tests reachability with the module-level connection
            ' string and type. A failure throws into the Catch, leaving bDBConnFail True.
            Using con As System.Data.Common.DbConnection = Db.CreateDbConnection(sErr)
                con.Open()
                con.Close()
            End Using

            ' The failure flag is cleared only if TrySettingsOnce succeeds.
            bDBConnFail = Not TrySettingsOnce(sErr)

            LogQueueHandler.SetLogProcessedHandler(AddressOf ServerLogActivity, Db, g_sPathData)

        Catch ex As Exception
            sErr = modGeneral.GetExceptionText(ex, 25)


        End Try

        Dim currentDbV As Integer = 0
        Dim dbLocationSettingsV As Integer = 0
        ' If settings never loaded, that counts as a connection failure.
        If g_Settings Is Nothing Then
            bDBConnFail = True
        Else

            currentDbV = GetMaxDBVersion()
            dbLocationSettingsV = g_Settings.DBVersion

        End If
        If bDBConnFail = True Then
            WriteLog("Error Connecting to DB: " + sErr, LOG_TYPE.ERROR, LOG_SOURCE.API)
        ElseIf (dbLocationSettingsV <> currentDbV) Then
            WriteLog("Database Migration is Needed: " + CStr(dbLocationSettingsV) + " => " + CStr(currentDbV), LOG_TYPE.ERROR, LOG_SOURCE.API)
            bDBConnFail = True
        End If

        If bDBConnFail Then
            ' In the migration case, sErr may be empty, so the exception text relies on the log
            ' entry above.
            Throw New Exception("Database Connection Failure: " & sErr)
        End If

        'Load Global variables
        SyncLock g_UDFLockObject
            ' The user-defined field list is replaced under its lock so that other threads never
            ' read it part-way through the update.
            g_UDF = GetListOfUDFs(Nothing, Nothing)
        End SyncLock

    End Sub
#End Region

#Region "Log Wrapper"
    ''' <summary>
    ''' Wrapper function which in combination with delegate handles writing to application log. 
    ''' </summary>
    ''' <param name="sMsg">Text of the message to be logged.</param>
    ''' <param name="iType">The LOG_TYPE of the message.</param>
    ''' <param name="iSource">The LOG_SOURCE of the message.</param>
    Public Sub WriteLog(sMsg As String, Optional iType As LOG_TYPE = LOG_TYPE.INFORMATION, Optional iSource As LOG_SOURCE = LOG_SOURCE.SERVICE)
        ' Every message goes to the database log, and the delegate is called only if one was
        ' supplied.
        modXpressEntry.AddToAppSpecificDatabaseLog(sMsg, iType, iSource)
        If m_Logger IsNot Nothing Then
            m_Logger.Invoke(sMsg, iType, iSource)
        End If
    End Sub
#End Region

#Region "Dispose"
    ''' <summary>
    ''' Disposes the <see cref="cXPEServiceHost"/> class.
    ''' </summary>
    ''' <param name="disposing">Indicates whether the class is actually being disposed (performed at some point during the call).</param>
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' No resources are released. The method only records that disposal happened.
        If Not Me.disposedValue Then
            If disposing Then

            End If

        End If
        Me.disposedValue = True

    End Sub

    ''' <summary>
    '''     Manually disposes the class. 
    ''' </summary>
    Public Sub Dispose() Implements IXPressEntryCommonAPI.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Disposal is already done, so the finalizer is suppressed.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
