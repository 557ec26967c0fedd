Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Utilities
Imports System.ServiceModel.Channels
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Ralvaria.Alerts
Imports XPressEntry
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Models
Imports XPressEntryServicesHost.modXpressEntry
Imports Ralvaria.Rfid
Imports XPressReports

Partial Public Class cXPEServiceHost
    Implements IXPressEntryAPI
    Implements IXPressEntryAPICallbacks
    Implements IXPressEntryCommonAPI

#Region "Service API Functions"

#Region "Alarms"

    Public Function SaveAlarmActivity(iAlarmType As AlarmType, iAlarmSourceType As AlarmSourceType, sSource As String,
                                    iReaderID As Integer, ByRef iDoorID As Integer, ByRef iUserID As Integer, ByRef iEnterExit As Integer, sTimestamp As String,
                                    ByRef sDescription As String, ByRef sGpsLocation As String, ByRef sFullData As String, ByRef alarmAct As AlarmActivityData,
                                      conn As DbConnection, trans As DbTransaction, ByRef sErr As String, Optional ByRef iInsertedActivityID As Integer = -1) As Boolean

        Dim bReturn As Boolean = True
        Dim sql As String = ""
        Dim bDidItOpen As Boolean = False

        Try
            If conn Is Nothing Then
                bDidItOpen = True
                conn = modDatabase.NewDBConnection(modDatabase.g_sConn, modDatabase.g_iConnType)
                conn.Open()
                trans = conn.BeginTransaction
            End If

            Dim plist As New List(Of DbParameter)
            plist.Add(modDatabase.NewDbParameter("alarm_type", DbType.Int32, iAlarmType))
            plist.Add(modDatabase.NewDbParameter("source_type", DbType.Int32, iAlarmSourceType))
            plist.Add(modDatabase.NewDbParameter("reader_id", DbType.Int32, iReaderID))
            plist.Add(modDatabase.NewDbParameter("door_id", DbType.Int32, iDoorID))
            plist.Add(modDatabase.NewDbParameter("user_id", DbType.Int32, iUserID))
            plist.Add(modDatabase.NewDbParameter("timestamp", DbType.String, sTimestamp))

            Dim scmd As DbCommand = modDatabase.NewDbCommand("SELECT COUNT(id) FROM alarm_activities WHERE (alarm_type=@alarm_type) AND (source_type=@source_type) AND (reader_id=@reader_id) AND (door_id=@door_id) AND (user_id=@user_id) AND (timestamp=@timestamp)", conn, trans)
            scmd.Parameters.AddRange(plist.ToArray)
            Dim rescnt As Object = scmd.ExecuteScalar

            If rescnt > 0 Then
                'alert already added (apparently can get panic multiple times so take initial one and stop inserting subsequent alerts
                sErr &= vbNewLine & "Error - Duplicate Entry - Received two panic alerts at the same timestamp. This alert has already been saved.We can safely ignore this."
                bReturn = False
            Else

                Dim utcnow As DateTime = cDb.UtcNowForDBInsert()

                plist = New List(Of DbParameter)
                plist.Add(modDatabase.NewDbParameter("@alarm_type", DbType.Int32, iAlarmType))
                plist.Add(modDatabase.NewDbParameter("@source_type", DbType.Int32, iAlarmSourceType))
                plist.Add(modDatabase.NewDbParameter("@source", DbType.String, sSource))
                plist.Add(modDatabase.NewDbParameter("@description", DbType.String, sDescription))
                plist.Add(modDatabase.NewDbParameter("@user_id", DbType.Int32, iUserID))
                plist.Add(modDatabase.NewDbParameter("@reader_id", DbType.Int32, iReaderID))
                plist.Add(modDatabase.NewDbParameter("@door_id", DbType.Int32, iDoorID))
                plist.Add(modDatabase.NewDbParameter("@enter_exit", DbType.Int32, iEnterExit))
                plist.Add(modDatabase.NewDbParameter("@gps_location", DbType.String, sGpsLocation))
                plist.Add(modDatabase.NewDbParameter("@timestamp", DbType.String, sTimestamp))
                plist.Add(modDatabase.NewDbParameter("@created_at", DbType.DateTime, utcnow))
                plist.Add(modDatabase.NewDbParameter("@updated_at", DbType.DateTime, utcnow))
                plist.Add(modDatabase.NewDbParameter("@full_text", DbType.String, sFullData))

                sql = "INSERT INTO alarm_activities (alarm_type,source_type,source,description,user_id,reader_id,door_id,enter_exit,gps_location,timestamp,created_at,updated_at,full_text) " &
                        "VALUES (@alarm_type,@source_type,@source,@description,@user_id,@reader_id,@door_id,@enter_exit,@gps_location,@timestamp,@created_at,@updated_at,@full_text)"
                Dim Affected As Integer = modDatabase.ExecuteNonQuery(sql, plist, sErr, conn, trans)
                If Affected > 0 Then
                    sErr = "Record Inserted : " & sql
                    iInsertedActivityID = modDatabase.ExecuteScalarQuery(modDatabase.SQL_LAST_INSERTED_IDENTITY(conn), modDatabase.g_sConn, conn, trans, "")
                    If alarmAct Is Nothing Then
                        If bReturn AndAlso g_ExternalDataManager IsNot Nothing Then g_ExternalDataManager.InsertActivityForDataManagers(iInsertedActivityID, ActivityType.ALARM_ACTIVITY, alarmAct, conn, trans)

                        Dim plist2 As New List(Of DbParameter)
                        plist2.Add(modDatabase.NewDbParameter("activity_id", DbType.Int32, iInsertedActivityID))
                        Dim rowsAlarm As DataRowCollection = modDatabase.GetDataRowsBySQL("SELECT * from alarm_activities where id=@activity_id", plist2, conn, trans, "")
                        If rowsAlarm IsNot Nothing AndAlso rowsAlarm.Count > 0 Then
                            alarmAct = New AlarmActivityData(rowsAlarm.Item(0), True)
                        End If
                    End If
                Else
                    sErr = "SQL did not insert entry : " & sErr
                    bReturn = False
                End If

                If bDidItOpen AndAlso trans IsNot Nothing Then trans.Commit()
            End If

        Catch ex As Exception
            bReturn = False
            sErr = "Save Alarm Activity : " & ex.Message & " : " & sql
            If bDidItOpen AndAlso trans IsNot Nothing Then
                trans.Rollback()
            End If
        Finally
            If bDidItOpen AndAlso conn IsNot Nothing Then
                If trans IsNot Nothing Then
                    trans.Dispose()
                    trans = Nothing
                End If

                If conn.State = ConnectionState.Open Then conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        End Try
        Return bReturn
    End Function
#End Region

#Region "Muster"

    Public Function GetMissingMusterUsers(iMusterSiteID As Integer, sFilter As String, iLimit As Integer, ByRef sErr As String) As List(Of UserData) Implements IXPressEntryAPI.GetMissingMusterUsers

        WriteLog("GetMissingMusterUsers: " & iMusterSiteID, Logging.LOG_TYPE.DEBUG, Logging.LOG_SOURCE.Service)
        Dim dt As DataTable
        dt = modDatabase.GetDataTableBySQL(BuildMusterSQL(MUSTER_INFO_TYPE.MISSING_USERS, sFilter, sFilter, "", iLimit, -1, iMusterSiteID), Nothing, Nothing, sErr)
        Dim users As List(Of UserData) = Nothing

        If dt IsNot Nothing Then
            users = New List(Of UserData)
            For Each dr As DataRow In dt.Rows
                Dim u = New UserData(dr)
                u.id = CInt(dr.Item("user_id"))
                u.badge_no = NullToString(dr.Item("user_badge_no"))
                u.user_occupancy.Fill(dr)
                users.Add(u)
            Next
        Else
            users = Nothing
        End If
        Return users

    End Function

    Public Function GetMusterActivity(dMoreRecentThan As Date, iMusterSite As Integer, Optional sWhere As String = "", Optional iRecordLimit As Integer = 200, Optional bShowImages As Boolean = False) As DataTable Implements IXPressEntryAPI.GetMusterActivity

        WriteLog("GetMusterActivity > " & dMoreRecentThan.ToString & " Muster Site:" & iMusterSite, Logging.LOG_TYPE.DEBUG, Logging.LOG_SOURCE.Service)

        Dim conn As DbConnection = Nothing
        Dim cmd As DbCommand = Nothing
        Dim greader As DbDataReader = Nothing

        Dim dtHistory As DataTable = Nothing

        Try
            conn = modDatabase.NewDBConnection(modDatabase.g_sConn & ReadOnlyString, -1)
            conn.Open()

            Dim sFilterZonesStart As String = ""

            GetMusterFilterZones(False, iMusterSite, Nothing, Nothing, sFilterZonesStart)

            cmd = modDatabase.NewDbCommand(GetMusterActivitySQL(sWhere, dMoreRecentThan, iRecordLimit, iMusterSite, bShowImages), conn)

            greader = cmd.ExecuteReader

            If greader.HasRows = True Then
                dtHistory = New DataTable
            End If

            If greader.HasRows = True Then
                dtHistory.Load(greader)
                greader.Close()
            End If

        Catch ex As Exception
            MsgBox(GetLocalizedResource("frmMain_3928_Failed_to_retrieve_activity_history_from_database_") & ex.Message)
        Finally
            CloseCmdAndConn(cmd, conn)
        End Try
        Return dtHistory

    End Function


    Public Function GetScannedMusterUsers(iMusterSiteID As Integer, sFilter As String, iLimit As Integer, ByRef sErr As String) As List(Of MusterActivityData) Implements IXPressEntryAPI.GetScannedMusterUsers
        WriteLog("GetScannedMusterUsers : " & iMusterSiteID, Logging.LOG_TYPE.DEBUG, Logging.LOG_SOURCE.Service)
        Dim dt As DataTable
        dt = modDatabase.GetDataTableBySQL(BuildMusterSQL(MUSTER_INFO_TYPE.SCANNED_USERS, sFilter, sFilter, "", iLimit, -1, iMusterSiteID), Nothing, Nothing, sErr)

        Dim users As List(Of MusterActivityData) = Nothing

        If dt IsNot Nothing Then
            users = New List(Of MusterActivityData)
            For Each dr As DataRow In dt.Rows
                users.Add(New MusterActivityData(dr))
            Next
        Else
            users = Nothing
        End If
        Return users

    End Function

    ''' <summary>
    ''' Ends the muster by Inserting/Updating records for users who are still in the area 
    ''' </summary>
    ''' <param name="iMusterSiteID">Muster Site ID to Finish</param>
    ''' <param name="sName"></param>
    ''' <param name="sDesc"></param>
    ''' <param name="bExisting">TRUE - just marking a site as finished, FALSE - Create a new site and end it</param>
    ''' <param name="iExistingMusterID"></param>
    ''' <remarks></remarks>
    Public Sub FinishMuster(iMusterSiteID As Integer, sName As String, sDesc As String, bExisting As Boolean, ByRef iExistingMusterID As Integer, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) Implements IXPressEntryAPI.FinishMuster

        Dim iRecords As Integer = -1
        Dim iMusterID As Integer = -1
        Dim sErr As String = ""
        Dim sSQL As String = ""
        Dim sWhereSite As String = ""

        Dim sSiteFilterMaster As String = ""
        Dim sSiteFilterUsers As String = ""
        Dim bResetUserLocations As Boolean = False


        If iMusterSiteID > 0 Then
            'limit to site
            sSiteFilterMaster = GetMusterFilterZones(False, iMusterSiteID, conn, trans, sErr)
            sWhereSite = " AND ((zone_start_id in " & sSiteFilterMaster & ") OR (zone_end_id in " & sSiteFilterMaster & "))"
            sSiteFilterUsers = " AND (user_occupancy.current_zone_id IN " & sSiteFilterMaster & ")"
        End If

        If bExisting Then
            iMusterID = iExistingMusterID
            'Check given ID exists
            If modDatabase.ExecuteScalarQuery("SELECT COUNT(*) from musters where id=" & iMusterID, "", conn, trans, sErr) <= 0 Then
                modXpressEntry.AddToAppSpecificDatabaseLog("Error finding existing muster! " & sErr, Logging.LOG_TYPE.ERROR, -1)
                Exit Sub
            End If
        Else
            Dim plist As New List(Of DbParameter)
            plist.Add(modDatabase.NewDbParameter("name", DbType.String, sName))
            plist.Add(modDatabase.NewDbParameter("description", DbType.String, sDesc))
            plist.Add(modDatabase.NewDbParameter("muster_site_id", DbType.String, iMusterSiteID))

            sSQL = "INSERT INTO musters (name,description,muster_site_id,date_end, created_at,updated_at) " &
                        "VALUES (@name,@description,@muster_site_id,NOW(),NOW(),NOW())"
            iRecords = modDatabase.ExecuteNonQuery(sSQL, plist, sErr, conn, trans)

            If iRecords > 0 Then
                iMusterID = modDatabase.GetIDFromField(sName, "musters", "name", 1, False, conn, trans, False)
                iExistingMusterID = iMusterID
                If iMusterID = -1 Then sErr = "Could Not Find Muster after Create!"
            End If

            If iMusterID = -1 Then
                modXpressEntry.AddToAppSpecificDatabaseLog("ERROR SAVING MUSTER:" & vbCrLf & sErr, Logging.LOG_TYPE.ERROR, -1)
                Exit Sub
            End If

            'we only reset the location of all user occupancy records to the zone at the start of the muster if this is ending a specific muster site
            If iMusterSiteID > 0 Then
                bResetUserLocations = GetMusterSiteResetToOriginalZone(iMusterSiteID, conn, trans, sErr)
            End If

        End If

        If bExisting Then 'if ending an existing muster then we set deleted at on any muster activities that are unverified, because they are now marked as verified
            sSQL = "UPDATE muster_activities set deleted_at=NOW(), updated_at=NOW() WHERE muster_activities.muster_id=" & iMusterID & " AND muster_activities.user_id IN(SELECT DISTINCT(user_id) from muster_activities where muster_id IS NULL and deleted_at IS NULL)"
            If sWhereSite <> "" Then sSQL &= sWhereSite
            iRecords = modDatabase.ExecuteNonQuery(sSQL, sErr, conn, trans, 0)
            If iRecords < 0 Then modXpressEntry.AddToAppSpecificDatabaseLog("Error Updating existing muster_activities to mark newly verified users " & sErr, Logging.LOG_TYPE.ERROR, -1)
        End If

        Dim wheresite As String = ""
        If iMusterSiteID > 0 Then
            wheresite = " AND (muster_site_id = " & iMusterSiteID & ")"
        End If

        'Link all future scans to this verified muster
        sSQL = "UPDATE muster_activities set updated_at=NOW(),status='VERIFIED', muster_id = " & iMusterID & " WHERE muster_ID is NULL AND deleted_at IS NULL "
        If wheresite <> "" Then sSQL &= wheresite
        iRecords = modDatabase.ExecuteNonQuery(sSQL, sErr, conn, trans, 0) 'Dont Add any more scans to the list after we End this particular muster, they can be part of subsequent scans
        'Link all present alerts to this Muster as well
        sSQL = "UPDATE alerts_muster_activities SET updated_at=NOW(), muster_activity_id=" & iMusterID & " WHERE muster_activity_id IS NULL "
        iRecords = modDatabase.ExecuteNonQuery(sSQL, sErr, conn, trans, 0) 'Dont Add any more scans to the list after we End this particular muster, they can be part of subsequent scans

        'Add users who were present at the MusterStart or entered since the start of the muster, this will filter out the ones who closed the lid before muster end
        If bResetUserLocations Then
            sSQL = "UPDATE user_occupancy set updated_at=NOW(), current_zone_timestamp=NOW(), current_zone_id=(SELECT TOP 1 zone_start_id from muster_activities where [status]='VERIFIED' AND muster_id = " & iMusterID & " and user_id=user_occupancy.id )
              where user_occupancy.id IN (SELECT user_id from muster_activities where [status]='VERIFIED' AND muster_id = " & iMusterID & ")"
            iRecords = modDatabase.ExecuteNonQuery(sSQL, sErr, conn, trans, 0) 'Dont Add any more scans to the list after we End this particular muster, they can be part of subsequent scans
        Else
            sSQL = "UPDATE user_occupancy set updated_at=NOW() where user_occupancy.id IN (SELECT user_id from muster_activities where [status]='VERIFIED' AND muster_id = " & iMusterID & ")"
            iRecords = modDatabase.ExecuteNonQuery(sSQL, sErr, conn, trans, 0) 'Dont Add any more scans to the list after we End this particular muster, they can be part of subsequent scans
        End If


        FindOrCreateServerReader(conn, trans, "") 'Make sure a reader record exists for the server for our activities to link to
        Dim dNowStr As String = cDb.UtcNowForDBInsert.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")

        'Add users still in the danger zone (ie not signed OUT) to the list as well
        sSQL = "INSERT INTO muster_activities (muster_id , reader_id, badge_no, status, user_id,zone_start_id, created_at, updated_at, timestamp, deleted_at) SELECT " & iMusterID & ",user_occupancy.last_seen_reader_id, (SELECT TOP 1 badge_no from badges where badges.user_id = users.id And deleted_at Is null order by badge_no ASC), 'UNVERIFIED', 
                users.id, user_occupancy.current_zone_id, user_occupancy.last_seen_timestamp , '" & dNowStr & "',NULL, CASE WHEN users.deleted_at IS NULL THEN NULL ELSE NOW() END from users
                LEFT JOIN user_occupancy on user_occupancy.id = users.id
                left join zones On user_occupancy.current_zone_id = zones.id where zones.id Is Not NULL And zones.is_hazard_area <> 0 AND zones.is_hazard_area IS NOT NULL AND NOT EXISTS (SELECT user_id from muster_activities where user_id=users.id and muster_id=" & iMusterID & " AND muster_activities.deleted_at IS NULL)"
        If sSiteFilterUsers <> "" Then sSQL &= sSiteFilterUsers
        iRecords = modDatabase.ExecuteNonQuery(sSQL, sErr, conn, trans, 0)

        If iRecords < 0 Then modXpressEntry.AddToAppSpecificDatabaseLog("Serious Error adding missing users to Muster: " & sErr, Logging.LOG_TYPE.ERROR, -1)

        If iMusterID <> -1 Then EmailFinishedMuster(iMusterID, iMusterSiteID)

    End Sub

    ''' <summary>
    ''' delete all un-finished muster data under the given site or everywhere
    ''' </summary>
    ''' <param name="iMusterSiteID">leave 0 to cancel all in progress musters</param>
    Public Sub CancelMuster(iMusterSiteID As Integer) Implements IXPressEntryAPI.CancelMuster
        Dim sWhere As String = "WHERE muster_id IS NULL AND deleted_at IS NULL"
        If iMusterSiteID > 0 Then sWhere &= $" AND (muster_site_id = {iMusterSiteID})"
        Dim sSQL As String = "UPDATE muster_activities SET deleted_at=NOW(), updated_at=NOW()" & sWhere
        Dim sErr As String = ""
        modDatabase.ExecuteNonQuery(sSQL, sErr, Nothing, Nothing, 0)

    End Sub

    ''' <summary>
    ''' Get the number or scanned users for the given muster site or all users if 0
    ''' </summary>
    ''' <param name="iMusterSiteID"></param>
    Public Function GetScannedCount(iMusterSiteID As Integer) As Integer Implements IXPressEntryAPI.GetScannedCount

        Dim sWhereSite As String = ""
        If iMusterSiteID > 0 Then
            sWhereSite &= $" AND (m1.muster_site_id = {iMusterSiteID}) "
        End If
        Return modDatabase.ExecuteScalarQuery("SELECT (
              SELECT COUNT(DISTINCT(m1.user_id)) FROM muster_activities m1 LEFT JOIN users ON users.id = m1.user_id AND users.deleted_at IS NULL 
              WHERE m1.muster_id Is NULL And (select id from zones where zones.deleted_at IS NULL AND zones.id=m1.zone_end_id) IS NOT NULL AND m1.deleted_at IS NULL 
              AND (m1.user_id > 0 AND m1.user_name <> 'MUSTER, START') " & sWhereSite & "
            ) 
           + 
              (SELECT COUNT(DISTINCT(m1.badge_no)) FROM muster_activities m1 LEFT JOIN users ON users.id = m1.user_id AND users.deleted_at IS NULL 
              WHERE m1.muster_id Is NULL And (select id from zones where zones.deleted_at IS NULL AND zones.id=m1.zone_end_id) IS NOT NULL AND m1.deleted_at IS NULL 
              AND (m1.user_id = -1 AND m1.user_name <> 'MUSTER, START') " & sWhereSite & ") as result",
            "", Nothing, Nothing, "")
    End Function
    ''' <summary>
    ''' Get the number of UNscanned users for the given muster site or all users if 0
    ''' </summary>
    ''' <param name="iMusterSiteID"></param>
    Public Function GetUnscannedCount(iMusterSiteID As Integer) As Integer Implements IXPressEntryAPI.GetUnscannedCount
        Dim sWhereSite As String = ""
        If iMusterSiteID > 0 Then sWhereSite = " AND user_occupancy.current_zone_id in " & GetMusterFilterZones(False, iMusterSiteID, Nothing, Nothing, "") & " "

        Dim sql As String = "SELECT COUNT(DISTINCT(u1.id)) FROM users u1   LEFT join user_occupancy on user_occupancy.id=u1.id  LEFT join zones on user_occupancy.current_zone_id = zones.id AND zones.deleted_at IS NULL WHERE u1.deleted_at IS NULL AND zones.id IS NOT NULL and zones.is_hazard_area <> 0 AND (NOT EXISTS(SELECT id FROM muster_activities m2 WHERE muster_id is NULL AND m2.user_id = u1.id AND (select id from zones z1 where z1.deleted_at IS NULL AND z1.id=m2.zone_end_id) IS NOT NULL AND m2.deleted_at IS NULL))"
        If sWhereSite <> "" Then sql &= sWhereSite

        Return modDatabase.ExecuteScalarQuery(sql, "", Nothing, Nothing, "")

    End Function

    Public Function GetMusterActivities(iMusterSiteID As Integer, dMoreRecentThan As Date, iLimit As Integer, ByRef sErr As String) As List(Of MusterActivityData) Implements IXPressEntryAPI.GetMusterActivities
        Dim sWhere As String = ""
        If modDatabase.g_iConnType = modDatabase.DB_TYPES.SQLITE Then
            sWhere = "timestamp >= datetime('" & dMoreRecentThan.ToString("yyyy-MM-dd HH:mm:ss") & "')"
        Else
            sWhere = "timestamp >= CAST('" & dMoreRecentThan.ToString("yyyy-MM-dd HH:mm:ss") & "' AS DATETIME)"
        End If

        WriteLog("GetMusterActivities : " & iMusterSiteID & " - " & sWhere, Logging.LOG_TYPE.DEBUG, Logging.LOG_SOURCE.Service)
        Dim dt As DataTable = modDatabase.GetDataTableBySQL(BuildMusterSQL(MUSTER_INFO_TYPE.SCANNED_USERS, "", "", sWhere, iLimit, -1, iMusterSiteID), Nothing, Nothing, sErr)
        Dim users As List(Of MusterActivityData) = Nothing

        If dt IsNot Nothing Then
            users = New List(Of MusterActivityData)
            For Each dr As DataRow In dt.Rows
                users.Add(New MusterActivityData(dr))
            Next
        Else
            users = Nothing
        End If
        Return users
    End Function

    Public Function GetMusterCounts(iMusterSiteID As Integer, ByRef iScannedCount As Integer, ByRef iMissingCount As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.GetMusterCounts
        Dim bReturn As Boolean = False
        WriteLog("GetMusterCounts", Logging.LOG_TYPE.DEBUG, Logging.LOG_SOURCE.Service)
        Try

            iScannedCount = GetScannedCount(iMusterSiteID)
            iMissingCount = GetUnscannedCount(iMusterSiteID)

            bReturn = True

        Catch ex As Exception
            sErr = GetExceptionText(ex, 25)
            bReturn = False
        End Try
        Return bReturn
    End Function


#End Region

#End Region


End Class
