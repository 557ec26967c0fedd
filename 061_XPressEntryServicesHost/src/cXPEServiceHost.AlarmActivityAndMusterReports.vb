' Part of the service host that saves alarm activities and runs the muster report queries.
' SaveAlarmActivity rejects a duplicate alarm, inserts the row, reloads it when the caller passed
' none and hands it to the external data managers, all inside one transaction: the caller's, or
' one it opens and commits itself. FinishMuster closes a muster: it creates or reuses the muster
' row, stamps open muster activities and alerts with its id, touches or resets the mustered users'
' occupancy, adds every user still in a hazard zone as UNVERIFIED, then hands off to the
' finished-muster email. GetMissingMusterUsers, GetMusterActivity and GetUnscannedCount read the
' same tables to report who is missing or has scanned.
Imports System.ServiceModel
Imports Ralvaria.DatabaseSync.modDatabase
Imports System.Net.Sockets
Imports FCSAPIWrapper
Imports Ralvaria.RFID
Imports Ralvaria.RFID.modEnums
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.ServiceModel.Web
Imports System.Data.SqlClient
Imports System.Data.Common
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Utilities.cConnectionSettings
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Models
Imports System.Messaging
Imports Certes
Imports Ralvaria.Models.modXPEModelDataTypes
Imports System.Environment
Imports System.Data.SqlServerCe
Imports Ralvaria.Utilities
Imports System.Net.Mail
Imports MailBee.Mime
Imports QRCoder
Imports Ralvaria.Encryption
Imports System.Drawing
Imports Ralvaria.DataManagerBase
Imports XPressBadge.Controls
Imports System.Drawing.Imaging
Imports Ralvaria.XpressEntry.BLL
Imports Ralvaria.XpressEntry.Queue
Imports Humanizer
Imports System.Web
Imports XPressEntry
Imports XPressReports

Partial Public Class cXPEServiceHost
	Implements IXPressEntryAPI
	Implements IXPressEntryAPICallbacks
	Implements IXPressEntryCommonAPI


    ''' <summary>
    ''' Returns False with nothing written when an alarm with the same type, source type, reader,
    ''' door, user and timestamp string exists; a caller's transaction is never committed or rolled
    ''' back here.
    ''' </summary>
    Public Function SaveAlarmActivity(iAlarmType As AlarmType, iAlarmSourceType As AlarmSourceType, sSource As String, iReaderID As Integer, ByRef iDoorID As Integer, ByRef iUserID As Integer, ByRef iEnterExit As Integer, sTimestamp As String, ByRef sDescription As String, ByRef sGpsLocation As String, ByRef sFullData As String, ByRef alarmAct As AlarmActivityData, conn As DbConnection, trans As DbTransaction, ByRef sErr As String, Optional ByRef iInsertedActivityID As Integer = -1) As Boolean Implements IXPressEntryCommonAPI.SaveAlarmActivity
        Dim bSuccess As Boolean = True
        Dim sSql As String = ""

        Dim bCreatedDBConnOnTheFly As Boolean = False

        Try
            ' With no connection given, any transaction passed in is replaced by one on the new
            ' connection.
            If (conn Is Nothing) Then
                bCreatedDBConnOnTheFly = True
                conn = modDatabase.NewDBConnection(g_sConn, g_iConnType)
                conn.Open()
                trans = conn.BeginTransaction()
            End If

            Dim params As List(Of DbParameter) = New List(Of DbParameter)()
            params.Add(modDatabase.NewDbParameter("alarm_type", Data.DbType.Int32, iAlarmType))
            params.Add(modDatabase.NewDbParameter("source_type", Data.DbType.Int32, iAlarmSourceType))
            params.Add(modDatabase.NewDbParameter("reader_id", Data.DbType.Int32, iReaderID))
            params.Add(modDatabase.NewDbParameter("door_id", Data.DbType.Int32, iDoorID))
            params.Add(modDatabase.NewDbParameter("user_id", Data.DbType.Int32, iUserID))
            params.Add(NewDbParameter("timestamp", DbType.String, sTimestamp))

            Dim cmd As DbCommand = modDatabase.NewDbCommand("SELECT COUNT(id) FROM alarm_activities WHERE (alarm_type=@alarm_type) AND (source_type=@source_type) AND (reader_id=@reader_id) AND (door_id=@door_id) AND (user_id=@user_id) AND (timestamp=@timestamp)", conn, trans)
            cmd.Parameters.AddRange(params.ToArray)
            ' Exit Try skips the commit, but nothing has been written yet, so the own transaction
            ' is just disposed in Finally.
            If cmd.ExecuteScalar() > 0 Then
                ' /* Badgechecks sometimes sends two invalid badge alerts with the same timestamp as the SIM was busy 
                ' when the first alarm fired. So we must find a way of limiting the second alarm. */
                sErr = sErr + vbNewLine + "Error - Duplicate Entry - Received two panic alerts at the same timestamp. This alert has already been saved.We can safely ignore this."
                bSuccess = False
                Exit Try
            End If

            ' timestamp needed to be converted to correct format
            ' In some cases it was not being written correctly (time being invalid)
            Dim dCreateUpdatedatTimestamp = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert

            ' The timestamp is stored as the given string; created_at and updated_at share one UTC
            ' value.
            Dim params2 As List(Of DbParameter) = New List(Of DbParameter)()
            params2.Add(NewDbParameter("@alarm_type", DbType.Int32, iAlarmType))
            params2.Add(NewDbParameter("@source_type", DbType.Int32, iAlarmSourceType))
            params2.Add(NewDbParameter("@source", DbType.String, sSource))
            params2.Add(NewDbParameter("@description", DbType.String, sDescription))
            params2.Add(NewDbParameter("@user_id", DbType.Int32, iUserID))
            params2.Add(NewDbParameter("@reader_id", DbType.Int32, iReaderID))
            params2.Add(NewDbParameter("@door_id", DbType.Int32, iDoorID))
            params2.Add(NewDbParameter("@enter_exit", DbType.Int32, iEnterExit))
            params2.Add(NewDbParameter("@gps_location", DbType.String, sGpsLocation))
            params2.Add(NewDbParameter("@timestamp", DbType.String, sTimestamp))
            params2.Add(NewDbParameter("@created_at", DbType.DateTime, dCreateUpdatedatTimestamp))
            params2.Add(NewDbParameter("@updated_at", DbType.DateTime, dCreateUpdatedatTimestamp))
            params2.Add(NewDbParameter("@full_text", DbType.String, sFullData))

            sSql = "INSERT INTO alarm_activities (alarm_type,source_type,source,description,user_id,reader_id,door_id,enter_exit,gps_location,timestamp,created_at,updated_at,full_text) VALUES (@alarm_type,@source_type,@source,@description,@user_id,@reader_id,@door_id,@enter_exit,@gps_location,@timestamp,@created_at,@updated_at,@full_text)"
            If ExecuteNonQuery(sSql, params2, sErr, conn, trans) > 0 Then

                ' On success sErr is overwritten with this message, so callers must judge by the
                ' return value, not by an empty sErr.
                sErr = "Record Inserted : " + sSql
                ' Read on the same connection and transaction so the identity is this insert's.
                iInsertedActivityID = ExecuteScalarQuery(SQL_LAST_INSERTED_IDENTITY(conn), g_sConn, conn, trans)

                ' A caller-supplied alarmAct is passed on as is; if the reread finds no row,
                ' Nothing is passed on.
                If alarmAct Is Nothing Then
                    Dim sSelectSql As String = "SELECT * from alarm_activities where id=@activity_id"
                    Dim select_params As List(Of DbParameter) = New List(Of DbParameter)()
                    select_params.Add(NewDbParameter("activity_id", DbType.Int32, iInsertedActivityID))
                    Dim dr_list As DataRowCollection = modDatabase.GetDataRowsBySQL(sSelectSql, select_params, conn, trans)
                    If (dr_list IsNot Nothing) AndAlso (dr_list.Count > 0) Then
                        alarmAct = New AlarmActivityData(dr_list(0))
                    End If
                End If
                'Send to the task queue
                If bSuccess AndAlso g_ExternalDataManager IsNot Nothing Then
                    ' The data managers get the same connection and transaction as the insert.
                    g_ExternalDataManager.InsertActivityForDataManagers(iInsertedActivityID, ActivityType.ALARM_ACTIVITY, alarmAct, conn, trans)
                End If
            Else
                sErr = "SQL did not insert entry : " + sErr
                bSuccess = False
            End If

            ' Only a transaction opened here is committed; the caller commits its own.
            If bCreatedDBConnOnTheFly Then
                If trans IsNot Nothing Then
                    trans.Commit()
                End If
            End If
        Catch ex As Exception
            bSuccess = False
            sErr = "Save Alarm Activity : " + ex.Message + " : " + sSql
            ' Likewise only the own transaction is rolled back on an exception.
            If bCreatedDBConnOnTheFly Then
                If trans IsNot Nothing Then
                    trans.Rollback()
                End If
            End If
        Finally
            ' Own transaction and connection are disposed whether or not they were committed.
            If bCreatedDBConnOnTheFly Then
                If (Not conn Is Nothing) Then
                    If (trans IsNot Nothing) Then
                        trans.Dispose()
                        trans = Nothing
                    End If
                    If (conn.State = ConnectionState.Open) Then
                        conn.Close()
                    End If
                    conn.Dispose()
                    conn = Nothing
                End If
            End If
        End Try

        Return bSuccess
    End Function

#Region "Muster Reports"
    Public Function GetMissingMusterUsers(
       iMusterSiteID As Integer,
       sFilter As String,
       iLimit As Integer,
       ByRef sErr As String) As List(Of UserData) Implements IXPressEntryAPI.GetMissingMusterUsers

        WriteLog($"GetMissingMusterUsers: {iMusterSiteID}", LOG_TYPE.DEBUG)
        ' Limit 0 actually returns at least one record - so we can use it for 0 = No Limit
        Dim dt As DataTable = modDatabase.GetDataTableBySQL(BuildMusterSQL(MUSTER_INFO_TYPE.MISSING_USERS, sFilter, sFilter, "", iLimit, -1, iMusterSiteID, True), Nothing, Nothing, sErr)

        Dim result As List(Of UserData)

        If dt IsNot Nothing Then
            result = New List(Of UserData)
            For Each dr As DataRow In dt.Rows
                Dim user As UserData = New UserData(dr)
                ' The joined row's user_id and user_badge_no replace the id and badge number
                ' UserData read from it.
                user.id = dr("user_id")
                user.badge_no = modGeneral.NullToString(dr("user_badge_no"), "")
                ' Occupancy fields come from the same joined row.
                user.user_occupancy.Fill(dr)
                result.Add(user)
            Next
        Else
            result = Nothing
        End If
        Return result
    End Function

    Public Function GetMusterActivity(
        dMoreRecentThan As Date,
        iMusterSite As Integer,
        Optional sWhere As String = "",
        Optional iRecordLimit As Integer = 200,
        Optional bShowImages As Boolean = False
    ) As DataTable Implements IXPressEntryAPI.GetMusterActivity

        WriteLog("GetMusterActivity > " + dMoreRecentThan.ToString + " Muster Site:" + CStr(iMusterSite), LOG_TYPE.DEBUG)

        Dim result As DataTable = Nothing
        Dim conn As DbConnection = Nothing
        Dim DR As DbDataReader = Nothing
        Dim cmd As DbCommand = Nothing


        Try

            ' Reads on its own read-only connection, never in a caller's transaction.
            conn = modDatabase.NewDBConnection(g_sConn & modXpressEntry.ReadOnlyString, iType:=-1)
            conn.Open()
            Dim sZones As String = modXpressEntry.GetMusterFilterZones(False, iMusterSite)

            cmd = modDatabase.NewDbCommand($"{modXpressEntry.GetMusterActivitySQL(sWhere, dMoreRecentThan, iRecordLimit, iMusterSite, bShowImages)}", conn)

            DR = cmd.ExecuteReader()

            ' The table is created only when there are rows, so both an empty result and a failure
            ' return Nothing.
            If DR.HasRows Then
                result = New DataTable
            End If

            If DR.HasRows Then
                result.Load(DR)
                DR.Close()
            End If

        Catch ex As Exception
            WriteLog(GetLocalizedResource("frmMain_3928_Failed_to_retrieve_activity_history_from_database_") + ex.Message, LOG_TYPE.ERROR)
        Finally
            CloseCmdAndConn(cmd, conn)
        End Try

        Return result
    End Function

    Public Sub FinishMuster(
        iMusterSiteID As Integer,
        sName As String, 
        sDesc As String,
        bExisting As Boolean,
        ByRef iExistingMusterID As Integer,
        Optional conn As DbConnection = Nothing,
        Optional trans As DbTransaction = Nothing) Implements IXPressEntryAPI.FinishMuster

        Dim iAffected As Integer = -1, iMusterID As Integer = -1
        Dim sErr As String = "", sSql As String = ""
        Dim sExtraMusterSiteSQL As String = "", sZoneFilter As String = ""
        Dim sUpdateZoneSql As String = ""
        Dim bResetUsersToOriginalZone As Boolean = False


        ' The site's zone list is used after IN, so it is a parenthesised list such as "(4,7)";
        ' with no site, no zone filter applies anywhere below.
        If (iMusterSiteID > 0) Then
            sZoneFilter = modXpressEntry.GetMusterFilterZones(False, iMusterSiteID, conn, trans, sErr)
            sExtraMusterSiteSQL = $" AND ((zone_start_id in {sZoneFilter}) OR (zone_end_id in {sZoneFilter}))"
            sUpdateZoneSql = $" AND (user_occupancy.current_zone_id IN {sZoneFilter})"
        End If

        ' An existing muster keeps its id; if the row is gone, this logs and returns with nothing
        ' changed.
        If bExisting Then
            iMusterID = iExistingMusterID
            ' Just add new activities to the existing muster record
            Dim iMusterCount As Integer = modDatabase.ExecuteScalarQuery($"SELECT COUNT(*) from musters where id={iMusterID}",
                                                                         sErr:=sErr,
                                                                         conn:=conn,
                                                                         trans:=trans)
            If (iMusterCount <= 0) Then
                modXpressEntry.AddToAppSpecificDatabaseLog($"Error finding existing muster! {sErr}", iType:=LOG_TYPE.ERROR)
                Return
            End If
        Else
            Dim params As New List(Of DbParameter)
            params.Add(NewDbParameter("name", DbType.String, sName))
            params.Add(NewDbParameter("description", DbType.String, sDesc))
            params.Add(NewDbParameter("muster_site_id", DbType.String, iMusterSiteID))
            ' A new muster is stamped as ended now.
            sSql = "INSERT INTO musters (name,description,muster_site_id,date_end, created_at,updated_at) VALUES (@name,@description,@muster_site_id,NOW(),NOW(),NOW())"
            iAffected = ExecuteNonQuery(sSql, params, sErr, conn, trans)
            If iAffected > 0 Then
                ' Find the newly created Muster ID
                iMusterID = modDatabase.GetIDFromField(sName, "musters", "name", 1, , conn, trans)
                ' Handed back even when the lookup failed (-1), so the caller can pass it again
                ' later with bExisting True.
                iExistingMusterID = iMusterID
                If iMusterID = -1 Then
                    sErr = "Could Not Find Muster after Create!"
                End If
            End If
            ' A failed insert or lookup stops here, before any activity is touched.
            If iMusterID = -1 Then
                modXpressEntry.AddToAppSpecificDatabaseLog("ERROR SAVING MUSTER:" + vbNewLine + sErr, LOG_TYPE.ERROR)
                Return
            End If
            ' Only a new muster may reset users to their starting zones; an existing one never
            ' does.
            If (iMusterSiteID > 0) Then
                bResetUsersToOriginalZone = GetMusterSiteResetToOriginalZone(iMusterSiteID, conn, trans, sErr)
            End If
        End If

        If bExisting Then
            ' Update any "unverified users" in muster_activities to now be verified
            sSql = $"UPDATE muster_activities set deleted_at=NOW(), updated_at=NOW() WHERE muster_activities.muster_id={iMusterID} AND muster_activities.user_id IN(SELECT DISTINCT(user_id) from muster_activities where muster_id IS NULL and deleted_at IS NULL)"
            ' Could be relative to Muster Sites - so need to add this in for missing users here
            If sExtraMusterSiteSQL <> "" Then
                ' Limits the soft delete to activities that start or end in the site's zones.
                sSql = sSql & sExtraMusterSiteSQL
            End If
            iAffected = ExecuteNonQuery(sSql,
                                          sErr,
                                          conn,
                                          trans)
            ' Only a negative count is treated as an error; zero rows is normal.
            If iAffected < 0 Then
                modXpressEntry.AddToAppSpecificDatabaseLog("Error Updating existing muster_activities to mark newly verified users " & sErr, iType:=LOG_TYPE.ERROR)
            End If
        End If

        ' Update Muster Activities to finished and add to this Muster - including handling Muster Sites
        Dim sMusterSiteSQL = ""
        If (iMusterSiteID > 0) Then
            sMusterSiteSQL = $" AND (muster_site_id = {iMusterSiteID})"
        End If
        ' Every open activity, of this site or of all sites when none is given, joins this muster
        ' as VERIFIED; this must follow the soft delete above, which looks for rows with no
        ' muster_id, and precede the occupancy updates, which select this muster's VERIFIED rows.
        sSql = $"UPDATE muster_activities set updated_at=NOW(),status='VERIFIED', muster_id = {iMusterID} WHERE muster_ID is NULL AND deleted_at IS NULL "
        If sMusterSiteSQL <> "" Then
            sSql = sSql & sMusterSiteSQL
        End If
        iAffected = ExecuteNonQuery(sSql,
                                      sErr,
                                      conn,
                                      trans)

        ' Now for any matching alerts
        sSql = $"UPDATE alerts_muster_activities SET updated_at=NOW(), muster_activity_id={iMusterID} WHERE muster_activity_id IS NULL "
        ' Every open alert gets the muster id stored in muster_activity_id, with no site filter.
        iAffected = ExecuteNonQuery(sSql,
                                      sErr,
                                      conn,
                                      trans)

        If bResetUsersToOriginalZone Then
            ' Each verified user goes back to the start zone of one of their verified activities
            ' in this muster, picked by TOP 1 with no order.
            sSql = $"UPDATE user_occupancy set updated_at=NOW(), current_zone_timestamp=NOW(), current_zone_id=(SELECT TOP 1 zone_start_id from muster_activities where [status]='VERIFIED' AND muster_id = {iMusterID} and user_id=user_occupancy.id )
              where user_occupancy.id IN (SELECT user_id from muster_activities where [status]='VERIFIED' AND muster_id = {iMusterID})"
            iAffected = ExecuteNonQuery(sSql,
                                      sErr,
                                      conn,
                                      trans)
        Else
            ' Otherwise only updated_at changes, so anything reading updated_at sees these users
            ' as changed.
            sSql = $"UPDATE user_occupancy set updated_at=NOW() where user_occupancy.id IN (SELECT user_id from muster_activities where [status]='VERIFIED' AND muster_id = {iMusterID})"
            iAffected = ExecuteNonQuery(sSql,
                                      sErr,
                                      conn,
                                      trans)
        End If


        ' First make sure the "Server" is an existing device in the database. If not, we need to fix that!
        Dim sServerReaderErr As String = ""
        modDatabaseXPE.FindOrCreateServerReader(conn, trans, sServerReaderErr)

        ' One timestamp string for every row inserted below; FFFFFFF drops trailing zeros of the
        ' fraction.
        Dim sCreateUpdateTimestamp = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")

        ' Now add all missing users to the Muster so they can easily be resolved in Custom Reports when a Muster is not found with similar info.
        sSql = $"INSERT INTO muster_activities (muster_id , reader_id, badge_no, status, user_id,zone_start_id, created_at, updated_at, timestamp, deleted_at) SELECT {iMusterID},user_occupancy.last_seen_reader_id, (SELECT TOP 1 badge_no from badges where badges.user_id = users.id And deleted_at Is null order by badge_no ASC), 'UNVERIFIED', 
                users.id, user_occupancy.current_zone_id, user_occupancy.last_seen_timestamp , '{sCreateUpdateTimestamp}',NULL, CASE WHEN users.deleted_at IS NULL THEN NULL ELSE NOW() END from users
                LEFT JOIN user_occupancy on user_occupancy.id = users.id
                left join zones On user_occupancy.current_zone_id = zones.id where zones.id Is Not NULL And zones.is_hazard_area <> 0 AND zones.is_hazard_area IS NOT NULL AND NOT EXISTS (SELECT user_id from muster_activities where user_id=users.id and muster_id={iMusterID} AND muster_activities.deleted_at IS NULL)"
        ' Limits the added users to those now in the site's zones.
        If sUpdateZoneSql <> "" Then
            sSql = sSql & sUpdateZoneSql
        End If

        ' Each added row takes the user's last-seen reader, zone and time (as created_at), the
        ' lowest non-deleted badge_no and a NULL timestamp; deleted users are added already
        ' soft-deleted, and users already in this muster are skipped.
        iAffected = ExecuteNonQuery(sSql,
                                      sErr,
                                      conn,
                                      trans)
        ' Only a negative count is logged.
        If iAffected < 0 Then
            modXpressEntry.AddToAppSpecificDatabaseLog($"Serious Error adding missing users to Muster: {sErr}", iType:=LOG_TYPE.ERROR)
        End If

        If (iMusterID <> -1) Then
            ' Finally, see if we should be emailing this export for finished mustering
            modXpressEntry.EmailFinishedMuster(iMusterID, iMusterSiteID)
        End If

    End Sub

    Public Function GetUnscannedCount(iMusterSiteID As Integer) As Integer Implements IXPressEntryAPI.GetUnscannedCount
        Dim sMusterSiteSQL As String = ""
        ' With a site, only users now in the site's zones are counted.
        If (iMusterSiteID > 0) Then
            sMusterSiteSQL = $" AND user_occupancy.current_zone_id in {modXpressEntry.GetMusterFilterZones(False, iMusterSiteID)} "
        End If
        ' Counts non-deleted users in non-deleted hazard zones with no open muster activity whose
        ' end zone still exists: a user in hazard zone 4 with an open activity ending in zone 9 is
        ' not counted, and one with no open activity is.
        Dim sSQL As String = "SELECT COUNT(DISTINCT(u1.id)) FROM users u1 " &
            "  LEFT join user_occupancy on user_occupancy.id=u1.id" &
            "  LEFT join zones on user_occupancy.current_zone_id = zones.id AND zones.deleted_at IS NULL WHERE u1.deleted_at IS NULL AND zones.id IS NOT NULL and zones.is_hazard_area <> 0 AND (NOT EXISTS(SELECT id FROM muster_activities m2 WHERE muster_id is NULL AND m2.user_id = u1.id AND (select id from zones z1 where z1.deleted_at IS NULL AND z1.id=m2.zone_end_id) IS NOT NULL AND m2.deleted_at IS NULL))"
        If sMusterSiteSQL <> "" Then
            sSQL = sSQL & sMusterSiteSQL
        End If

        Return ExecuteScalarQuery(sSQL)
    End Function

#End Region

End Class
