Imports Ralvaria.Controls
Imports Microsoft.Diagnostics.Runtime
Imports System.Security.Cryptography.X509Certificates
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.IdentityModel.Selectors
Imports System.IdentityModel.Tokens
Imports XPressEntry
Imports System.ComponentModel
Imports Ralvaria.DatabaseSync
Imports XPressBadge.Controls
Imports System.IO.Compression
Imports Ralvaria.Forms
Imports System.Drawing.Printing
Imports Ralvaria.ScheduleTimer
Imports System.Text.RegularExpressions
Imports System.Data.Common
Imports Twilio.Api
Imports XPressReportsBackend
Imports Ralvaria.Alerts

<System.ComponentModel.DesignerCategory("code")>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerSession, IncludeExceptionDetailInFaults:=True, UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Partial Public Class cXPEServiceHost
    Implements IXPressEntryAPI, IXPressEntryAPICallbacks, IXPressEntryCommonAPI

    Public Function GetMusterSites(ByRef sErr As String) As System.Collections.Generic.List(Of MusterSiteData) Implements IXPressEntryAPI.GetMusterSites
        WriteLog("GetMusterSites", Logging.LOG_TYPE.DEBUG, Logging.LOG_SOURCE.API)
        Dim lRet As List(Of MusterSiteData) = Nothing
        Dim dt As DataTable = GetDataTableBySQL("SELECT * from muster_sites where deleted_at IS NULL order by name ASC", Nothing, Nothing, sErr)
        If Not dt Is Nothing Then
            lRet = New List(Of MusterSiteData)
            For Each dr As DataRow In dt.Rows
                Dim cMusterSite As MusterSiteData = New MusterSiteData(dr)
                Dim lMusterSitesMusterToZones = New List(Of MusterSitesMusterToZonesData)
                Dim muster_site_musters_to_zones_dt = GetDataTableBySQL("SELECT * FROM muster_sites_muster_to_zones WHERE deleted_at IS NULL AND muster_site_id=" & cMusterSite.id, Nothing, Nothing, sErr)
                If Not muster_site_musters_to_zones_dt Is Nothing AndAlso muster_site_musters_to_zones_dt.Rows.Count > 0 Then
                    For Each muster_site_muster_to_zone_row As DataRow In muster_site_musters_to_zones_dt.Rows
                        Dim muster_site_muster_to_zone As MusterSitesMusterToZonesData = New MusterSitesMusterToZonesData(muster_site_muster_to_zone_row)
                        lMusterSitesMusterToZones.Add(muster_site_muster_to_zone)
                    Next
                End If
                Dim lMusterSitesMonitoredZones = New List(Of MusterSitesMonitoredZonesData)
                Dim muster_site_monitored_zone_dt = GetDataTableBySQL("SELECT * FROM muster_sites_monitored_zones WHERE deleted_at IS NULL AND muster_site_id=" & cMusterSite.id, Nothing, Nothing, sErr)
                If Not muster_site_monitored_zone_dt Is Nothing AndAlso muster_site_monitored_zone_dt.Rows.Count > 0 Then
                    For Each muster_site_muster_to_zone_row As DataRow In muster_site_monitored_zone_dt.Rows
                        Dim muster_site_muster_to_zone As MusterSitesMonitoredZonesData = New MusterSitesMonitoredZonesData(muster_site_muster_to_zone_row)
                        lMusterSitesMonitoredZones.Add(muster_site_muster_to_zone)
                    Next
                End If
                Dim lMusterSitesReaders = New List(Of MusterSitesReaderData)
                Dim muster_site_readers_dt = GetDataTableBySQL("SELECT * FROM muster_sites_readers WHERE deleted_at IS NULL AND muster_site_id=" & cMusterSite.id, Nothing, Nothing, sErr)
                If Not muster_site_readers_dt Is Nothing AndAlso muster_site_readers_dt.Rows.Count > 0 Then
                    For Each muster_site_muster_to_zone_row As DataRow In muster_site_readers_dt.Rows
                        Dim muster_site_muster_to_zone As MusterSitesReaderData = New MusterSitesReaderData(muster_site_muster_to_zone_row)
                        lMusterSitesReaders.Add(muster_site_muster_to_zone)
                    Next
                End If
                cMusterSite.lMusterSitesMusterToZones = lMusterSitesMusterToZones
                cMusterSite.lMusterSitesMonitoredZones = lMusterSitesMonitoredZones
                cMusterSite.lMusterSitesReaders = lMusterSitesReaders
                lRet.Add(cMusterSite)
            Next
        End If
        Return lRet
    End Function
    Public Function GetMusters(ByRef sErr As String) As System.Collections.Generic.List(Of MusterData) Implements IXPressEntryAPI.GetMusters
        WriteLog("GetMusters", Logging.LOG_TYPE.DEBUG, Logging.LOG_SOURCE.API)
        Dim lRet As List(Of MusterData) = Nothing
        Dim dt As DataTable = GetDataTableBySQL("SELECT * from musters order by created_at DESC", Nothing, Nothing, sErr)
        If Not dt Is Nothing Then
            lRet = New List(Of MusterData)
            For Each dr As DataRow In dt.Rows
                lRet.Add(New MusterData(dr))
            Next
        End If
        Return lRet
    End Function

    Public Function BuildMusterSQL(ByVal iType As MUSTER_INFO_TYPE, ByVal sUserFilter As String, ByVal sReaderFilter As String, ByVal sDateFilter As String, ByVal iLimit As Integer, ByVal iMusterID As Integer, ByVal iMusterSiteID As Integer, bIncludeUsersFields As Boolean) As String
        Dim sRet As String = ""
        Dim sMusterSiteFilter As String = ""
        If iMusterSiteID > 0 Then
            If iType = MUSTER_INFO_TYPE.SCANNED_USERS Then
                sMusterSiteFilter = String.Format(" AND muster_activities.muster_site_id = {0} ", iMusterSiteID)
            Else
                Dim sZones As String = modXpressEntry.GetMusterFilterZones(False, iMusterSiteID, Nothing, Nothing, "")
                sMusterSiteFilter = " AND user_occupancy.current_zone_id in " & sZones & " "
            End If
        End If
        Dim sUserNameFilter As String = ""
        If sUserFilter <> "" Then
            Dim lstFields As New List(Of String)
            lstFields.Add("users.first_name")
            lstFields.Add("users.last_name")
            lstFields.Add("companies.name")
            sUserNameFilter = "AND (" & modXpressEntry.CreateSqlWHERE(lstFields, sUserFilter.Replace("'", "''"), False)
            sUserNameFilter &= " OR exists(select id from badges where badges.deleted_at IS NULL and badges.user_id = users.id and badges.badge_no LIKE '%" & sUserFilter.Replace("'", "''") & "%'))"
        End If
        If Not String.IsNullOrEmpty(sDateFilter) Then sUserNameFilter &= " AND (" + sDateFilter + ")"
        Select Case iType
            Case MUSTER_INFO_TYPE.SCANNED_USERS
                If modDatabase.g_iConnType = modDatabase.DB_TYPES.SQLSERVER Then
                    sRet = "SELECT TOP " & iLimit & " 'VERIFIED' as status,MAX(muster_activities.timestamp) as timestamp, MAX(muster_activities.user_id) as user_id, MAX(muster_activities.badge_no) as user_badge_no,MAX(muster_activities.badge_no) as badge_no,MAX(readers.name) as reader_name, MAX(user_name) as user_name,MAX(users.first_name) as first_name, MAX(users.last_name)  as last_name,MAX(users.picture_id) as picture_id,MAX(user_occupancy.current_zone_timestamp) as zone_updated_at,MAX(user_occupancy.last_seen_timestamp) as last_seen_timestamp, " +
                  "MAX(zones.name) as current_zone_name, " +
                  " MAX(z2.name) as came_from_zone_name, MAX(z3.name) as scanned_zone_name, MAX(muster_activities.id) as id, MAX(muster_activities.external_id) as external_id,MAX(muster_activities.external_id) as external_data, MAX(zone_start_id) as zone_start_id,MAX(zone_end_id) as zone_end_id,MAX(reader_id) as reader_id,MAX(companies.name) as company_name,MAX(muster_site_id) as muster_site_id,MAX(muster_id) as muster_id  from muster_activities " +
                  "LEFT JOIN users on users.id = muster_activities.user_id AND users.deleted_at IS NULL " +
                  "LEFT JOIN user_occupancy on users.id = user_occupancy.id " +
                  "LEFT JOIN companies on companies.id = users.company_id AND companies.deleted_at IS NULL " +
                  "LEFT JOIN badges on users.id = badges.user_id AND badges.deleted_at IS NULL " +
                  "LEFT JOIN zones on zones.id = user_occupancy.current_zone_id AND zones.deleted_at IS NULL " +
                  "LEFT JOIN zones z2 on z2.id = muster_activities.zone_start_id AND z2.deleted_at IS NULL " +
                  "LEFT JOIN zones z3 on z3.id = muster_activities.zone_end_id AND z3.deleted_at IS NULL " +
                  "LEFT JOIN readers on readers.id = muster_activities.reader_id " +
                  "WHERE muster_id IS NULL AND muster_activities.deleted_at IS NULL "
                Else
                    sRet = "SELECT 'VERIFIED' as status,muster_activities.timestamp as timestamp,muster_activities.*, muster_activities.badge_no as user_badge_no, readers.name as reader_name, user_name as [user_name],users.first_name, users.last_name,users.picture_id, users.emergency_creation, user_occupancy.current_zone_timestamp as zone_updated_at,user_occupancy.last_seen_timestamp as last_seen_timestamp, companies.name as company_name, " +
                  " zones.name as current_zone_name, " +
                  " z2.name as came_from_zone_name, z3.name as scanned_zone_name  from muster_activities " +
                  "LEFT JOIN users on users.id = muster_activities.user_id AND users.deleted_at IS NULL " +
                  "LEFT JOIN user_occupancy on users.id = user_occupancy.id " +
                  "LEFT JOIN companies on companies.id = users.company_id AND companies.deleted_at IS NULL " +
                  "LEFT JOIN badges on users.id = badges.user_id AND badges.deleted_at IS NULL " +
                  "LEFT JOIN zones on zones.id = user_occupancy.current_zone_id AND zones.deleted_at IS NULL " +
                  "LEFT JOIN zones z2 on z2.id = muster_activities.zone_start_id AND z2.deleted_at IS NULL " +
                  "LEFT JOIN zones z3 on z3.id = muster_activities.zone_end_id AND z3.deleted_at IS NULL " +
                  "LEFT JOIN readers on readers.id = muster_activities.reader_id " +
                  "WHERE muster_id IS NULL AND muster_activities.deleted_at IS NULL "
                End If
                If sUserNameFilter <> "" Then
                    sRet &= sUserNameFilter
                End If
                If sMusterSiteFilter <> "" Then
                    sRet &= sMusterSiteFilter
                End If
                If modDatabase.g_iConnType = modDatabase.DB_TYPES.SQLSERVER Then
                    sRet &= " GROUP BY CASE WHEN (CONVERT(varchar(55), muster_activities.user_id) = '-1') THEN CONVERT(varchar(55), muster_activities.badge_no) ELSE CONVERT(VARCHAR(55), muster_activities.user_id) END, user_name 
                    ORDER BY MAX(muster_activities.timestamp) DESC, MAX(users.last_name) ASC, MAX(users.first_name) ASC "
                Else
                    sRet &= " GROUP BY muster_activities.user_id ORDER BY muster_activities.timestamp DESC, users.last_name ASC, users.first_name ASC"
                End If
                If modDatabase.g_iConnType = modDatabase.DB_TYPES.SQLITE Then
                    sRet &= " LIMIT " & iLimit
                End If
            Case MUSTER_INFO_TYPE.MISSING_USERS
                Dim sUserUDFQueries As String = ""
                SyncLock g_UDFLockObject
                    sUserUDFQueries = BuildUserUDFQueries(g_UDF)
                End SyncLock
                sRet = "SELECT 'UNVERIFIED' as status,user_occupancy.current_zone_timestamp as timestamp, users.id as user_id, " + sUserUDFQueries + "(SELECT TOP 1 badge_no from badges where badges.user_id=users.id and badges.deleted_at IS NULL) as user_badge_no, " & modDatabase.GetSQLForFullName() & " as user_name,users.first_name, users.last_name, users.emergency_creation, user_occupancy.*,readers.name as last_seen_reader_name,  zones.name as current_zone_name" &
                  IIf(bIncludeUsersFields, ", users.* ", "") &
                  " from users " &
                  "LEFT JOIN user_occupancy on users.id=user_occupancy.id " &
                  "LEFT join zones on user_occupancy.current_zone_id = zones.id And zones.deleted_at Is NULL " &
                  "LEFT JOIN companies on companies.id = users.company_id  " &
                  "LEFT JOIN readers on readers.id = user_occupancy.last_seen_reader_id " &
                  "WHERE zones.id Is Not NULL And zones.is_hazard_area <> 0 And users.deleted_at Is NULL And  " &
                  "(Not EXISTS(SELECT id FROM muster_activities m2 WHERE muster_id Is NULL And " &
                  "m2.user_id = users.id And m2.deleted_at IS NULL))"
                If sUserNameFilter <> "" Then
                    sRet &= sUserNameFilter
                End If
                If sMusterSiteFilter <> "" Then
                    sRet &= sMusterSiteFilter
                End If
                If modXpressEntry.g_Settings.ShowAndSortByLastReaderScan Then
                    sRet &= " ORDER BY user_occupancy.last_seen_timestamp DESC, users.last_name ASC, users.first_name ASC LIMIT " & iLimit
                Else
                    sRet &= " ORDER BY user_occupancy.current_zone_timestamp DESC, users.last_name ASC, users.first_name ASC LIMIT " & iLimit
                End If
        End Select
        Return sRet

    End Function

    Public Shared Function BuildUserUDFQueries(udfs As List(Of UDFData)) As String
        Dim sUserUDFQueries = ""
        If Not udfs Is Nothing Then
            For Each udf In udfs
                sUserUDFQueries &= "(select TOP 1 value from users_udfs LEFT JOIN udfs ON udfs.id = users_udfs.udf_id where users_udfs.deleted_at IS NULL AND udfs.deleted_at IS NULL AND users_udfs.user_id=users.id AND users_udfs.udf_id=" & udf.id & ") as udf_" & udf.id & ","
            Next
        End If
        Return sUserUDFQueries
    End Function

    Public Sub DownloadSMSDataNow() Implements IXPressEntryAPI.DownloadSMSDataNow
        If Not g_cTwilioListener Is Nothing Then
            g_cTwilioListener.DownloadNow()
        End If
    End Sub

    Public Function DeleteEvent(iEventID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.DeleteEvent
        If Not CanUserEditData(sErr) Then Return False
        Dim bSuccess As Boolean = False
        Dim sSql = "UPDATE events set deleted_at=NOW(),updated_at=NOW() where id=" & iEventID
        If modDatabase.ExecuteNonQuery(sSql, sErr, Nothing, Nothing, 0) > 0 Then
            bSuccess = True
        End If
        If bSuccess Then
            sSql = "UPDATE events_zones set deleted_at=NOW(),updated_at=NOW() where event_id=" & iEventID
            If modDatabase.ExecuteNonQuery(sSql, sErr, Nothing, Nothing, 0) < 0 Then bSuccess = False
        End If
        If bSuccess Then
            sSql = "UPDATE events_companies set deleted_at=NOW(),updated_at=NOW() where event_id=" & iEventID
            If modDatabase.ExecuteNonQuery(sSql, sErr, Nothing, Nothing, 0) < 0 Then bSuccess = False
        End If
        If bSuccess Then
            sSql = "UPDATE events_groups set deleted_at=NOW(),updated_at=NOW() where event_id=" & iEventID
            If modDatabase.ExecuteNonQuery(sSql, sErr, Nothing, Nothing, 0) < 0 Then bSuccess = False
        End If
        If bSuccess Then
            sSql = "UPDATE events_users set deleted_at=NOW(),updated_at=NOW() where event_id=" & iEventID
            If modDatabase.ExecuteNonQuery(sSql, sErr, Nothing, Nothing, 0) < 0 Then bSuccess = False
        End If
        If bSuccess Then
            sSql = "UPDATE event_activities set deleted_at=NOW(),updated_at=NOW() where event_id=" & iEventID
            If modDatabase.ExecuteNonQuery(sSql, sErr, Nothing, Nothing, 0) < 0 Then bSuccess = False
        End If
        Try
            Return bSuccess
        Finally
            EventModified(iEventID)
        End Try
    End Function

    Public Function DeleteEventActivities(lstActivityIDs As List(Of Integer), ByRef sErr As String) As Boolean Implements IXPressEntryAPI.DeleteEventActivities
        If Not CanUserEditData(sErr) Then Return False
        Dim bSuccess As Boolean = False
        If lstActivityIDs Is Nothing OrElse lstActivityIDs.Count = 0 Then Return False
        Dim sList As String = ""
        For Each i In lstActivityIDs
            sList &= i.ToString & ","
        Next
        sList = sList.TrimEnd(","c)
        Dim sSql = "UPDATE event_activities set deleted_at=NOW(),updated_at=NOW() where id IN (" & sList & ")"
        If modDatabase.ExecuteNonQuery(sSql, sErr, Nothing, Nothing, 0) > 0 Then
            bSuccess = True
        End If
        Dim iEventID = modDatabase.ExecuteScalarQuery("SELECT event_id from event_activities where id IN (" & sList & ") LIMIT 1", "", Nothing, Nothing, "")
        Try
            Return bSuccess
        Finally
            EventModified(iEventID)
        End Try
    End Function

    Public Function ListEvents(sSearchVal As String, bIncludeArchived As Boolean, bOnlyUpcomingEvents As Boolean, ByRef sErr As String) As List(Of EventData) Implements IXPressEntryAPI.ListEvents
        Dim events As DataTable = Nothing
        Dim retVal As New List(Of EventData)
        Dim con As DbConnection = Nothing
        Try
            Dim whereClause As String = "WHERE deleted_at Is NULL "
            Dim orderBy As String = " ORDER BY start_time ASC "
            Dim parameters As New List(Of DbParameter)
            If Not String.IsNullOrWhiteSpace(sSearchVal) Then
                parameters.Add(modDatabase.NewDbParameter("name", DbType.String, sSearchVal & "%", -1))
                whereClause &= " And name Like @name"
            End If
            If Not bIncludeArchived Then
                whereClause &= " And archived = 0"
            End If
            If bOnlyUpcomingEvents Then
                whereClause &= " And (NOW() >= DateTime(start_time, '+24 hours') AND NOW() < end_time) "
            End If

            'get events
            con = modDatabase.NewDBConnection(modDatabase.g_sConn)
            con.Open()
            events = modDatabase.GetDataTableBySQL("SELECT * FROM events  " & whereClause & orderBy, parameters, con, Nothing, sErr)

            If Not events Is Nothing Then
                For Each dr As DataRow In events.Rows
                    Dim ed As EventData = New EventData(dr)
                    If Not ed Is Nothing AndAlso ed.id <> -1 Then
                        ed = FillEventData(ed, sErr, con)
                        retVal.Add(ed)
                    End If
                Next
            End If
        Catch ex As Exception
            retVal = Nothing
            sErr = modGeneral.GetExceptionText(ex, 25)
        Finally
            If Not con Is Nothing Then
                If con.State = ConnectionState.Open Then
                    con.Close()
                End If
                con.Dispose()
            End If
        End Try

        Return retVal
    End Function

    Public Function LoadEvent(iEventID As Integer, ByRef sErr As String) As EventData Implements IXPressEntryAPI.LoadEvent
        Dim dr As DataRow = GetDataRowFromTable(iEventID, "events", "", sErr, Nothing, Nothing)
        Dim ev As EventData = Nothing
        If Not dr Is Nothing Then
            ev = New EventData(dr)
            ev = FillEventData(ev, sErr, Nothing)
        End If
        Return ev
    End Function

    Private Function FillEventData(ByRef ed As EventData, ByRef sErr As String, conn As DbConnection) As EventData
        Dim iEventID As Integer = ed.id
        If iEventID = -1 Then
            Return Nothing
        End If
        'get attached items
        Dim whereClause As String = " WHERE users.deleted_at IS NULL AND events_users.deleted_at IS NULL AND event_id=" & iEventID
        Dim drsUsers As DataRowCollection = GetDataRowsBySQL("SELECT * FROM users " & _
                                                   " INNER JOIN events_users on events_users.user_id = users.id " & _
                                                   whereClause & _
                                                   " ORDER BY users.last_name ASC ", conn, Nothing, sErr, -1)
        If Not drsUsers Is Nothing Then
            For Each dr As DataRow In drsUsers
                ed.users.Add(New UserData(dr))
            Next
        End If
        whereClause = " WHERE groups.deleted_at IS NULL AND events_groups.deleted_at IS NULL AND event_id=" & iEventID
        Dim drsGroups As DataRowCollection = GetDataRowsBySQL("SELECT *, (select count(users.id) from users inner join groups_users on groups_users.user_id = users.id " & _
                                                              "             where groups_users.deleted_at IS NULL AND groups_users.group_id=groups.id) as user_count  FROM groups " & _
                                                              " INNER JOIN events_groups on events_groups.group_id = groups.id " & _
                                                              whereClause & _
                                                              " ORDER BY groups.name ASC ", conn, Nothing, sErr, -1)
        If Not drsGroups Is Nothing Then
            For Each dr As DataRow In drsGroups
                Dim gd As New GroupData(dr)
                gd.user_count = NullToInteger(dr("user_count"), -1)
                ed.groups.Add(gd)
            Next
        End If
        whereClause = " WHERE companies.deleted_at IS NULL AND events_companies.deleted_at IS NULL AND event_id=" & iEventID
        Dim drsCompanies As DataRowCollection = GetDataRowsBySQL("SELECT *, (select count(users.id) from USERS where users.deleted_at IS NULL AND users.company_id=companies.id) as user_count  FROM companies " & _
                                                           " INNER JOIN events_companies on events_companies.company_id = companies.id " & _
                                                           whereClause & _
                                                           " ORDER BY companies.name ASC ", conn, Nothing, sErr, -1)
        If Not drsCompanies Is Nothing Then
            For Each dr As DataRow In drsCompanies
                Dim co As New CompanyData(dr)
                co.user_count = NullToInteger(dr("user_count"), -1)
                ed.companies.Add(co)
            Next
        End If
        whereClause = " WHERE zones.deleted_at IS NULL AND events_zones.deleted_at IS NULL AND event_id=" & iEventID
        Dim drsZones As DataRowCollection = GetDataRowsBySQL("SELECT * FROM zones " & _
                                                           " INNER JOIN events_zones on events_zones.zone_id = zones.id " & _
                                                           whereClause & _
                                                           " ORDER BY zones.name ASC ", conn, Nothing, sErr, -1)
        If Not drsZones Is Nothing Then
            For Each dr As DataRow In drsZones
                ed.zones.Add(New ZoneData(dr))
            Next
        End If
        Return ed
    End Function

    Private Function CanUserEditData(ByRef sErr As String) As Boolean

        If OperationContext.Current Is Nothing Then
            'this is running from inside the host, so allow it
            Return True
        End If

        Dim loggedInRole As LoggedInUserRoleData = GetLoggedInRole()
        If loggedInRole Is Nothing Then
            sErr = "Could not Retrieve Logged In User"
            Return False
        Else
            Dim bCanEdit As Boolean = loggedInRole.CanEdit()
            If Not bCanEdit Then
                sErr = "User Cannot Edit Data"
            End If
            Return bCanEdit
        End If
    End Function

    Private Function UseUserAdmin(ByRef sErr As String) As Boolean

        If OperationContext.Current Is Nothing Then
            'this is running from inside the host, so allow it
            Return True
        End If

        Dim loggedInRole As LoggedInUserRoleData = GetLoggedInRole()
        If loggedInRole Is Nothing Then
            sErr = "Could not Retrieve Logged In User"
            Return False
        Else
            Dim bCanEdit As Boolean = loggedInRole.IsAdmin()
            If Not bCanEdit Then
                sErr = "User Is Not an Admin"
            End If
            Return bCanEdit
        End If
    End Function

    Public Function SaveEvent(ByRef ev As EventData, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.SaveEvent
        Dim bSuccess As Boolean = False
        Dim iRecID As Integer = -1
        If Not CanUserEditData(sErr) Then Return False
        'convert start_time and end_time to UTC before saving
        ev.start_time = New DateTime(ev.start_time.ToUniversalTime.Ticks, DateTimeKind.Unspecified)
        ev.end_time = New DateTime(ev.end_time.ToUniversalTime.Ticks, DateTimeKind.Unspecified)
        bSuccess = UpdateOrCreate(Of EventData)(ev, sErr, iRecID, Nothing, Nothing)
        If bSuccess Then
            If ev.id = -1 Then ev.id = iRecID
            'update the group associations
            bSuccess = UpdateEventJoinTableFromList(ev.id, ev.groups, "events_groups", "group_id", sErr)
            'update the user associations
            If bSuccess Then
                bSuccess = UpdateEventJoinTableFromList(ev.id, ev.users, "events_users", "user_id", sErr)
            End If
            'update the zone associations
            If bSuccess Then
                bSuccess = UpdateEventJoinTableFromList(ev.id, ev.zones, "events_zones", "zone_id", sErr)
            End If
            'update the company associations
            If bSuccess Then
                bSuccess = UpdateEventJoinTableFromList(ev.id, ev.companies, "events_companies", "company_id", sErr)
            End If
        End If
        Try
            Return bSuccess
        Finally
            EventModified(ev.id)
        End Try
    End Function
End Class
