Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports Ralvaria.Utilities
Imports Ralvaria.Models
Imports XPressEntry
Imports Ralvaria.DatabaseSync
Imports System.Web.Mail
Imports Twilio.Api
Imports System.Security.Cryptography.X509Certificates
Imports Ralvaria.SecurityTokens
Imports Ralvaria.Email
Imports Ralvaria.RFID
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Encryption


Partial Public Class cXPEServiceHost

    Implements IXPressEntryAPI, IXPressEntryAPICallbacks, IXPressEntryCommonAPI

    Public Sub HandheldSetupNumberDevicesChanged(iCount As Integer) Implements IXPressEntryCommonAPI.HandheldSetupNumberDevicesChanged

        ' Each client call has its own Try so that one failing or disconnected client does not
        ' stop the others. Errors are dropped and the client stays registered. The local event is
        ' raised only after every client has been tried.
        For Each client As KeyValuePair(Of String, IXPressEntryAPICallbacks) In connectedClients.Values
            Try

                client.Value.HandheldSetupNumberDevicesChanged(iCount)

            Catch ex As Exception

            End Try
        Next

        RaiseEvent OnHandheldSetupNumberDevicesChanged(iCount)

    End Sub

    Public Sub SyncStatusChange(DMGuid As Guid, st As modXPEModelDataTypes.SyncType, bRunning As Boolean, bupdatedone As Boolean) Implements IXPressEntryCommonAPI.SyncStatusChange

        For Each client As KeyValuePair(Of String, IXPressEntryAPICallbacks) In connectedClients.Values
            Try

                client.Value.SyncStatusChange(DMGuid, st, bRunning, bupdatedone)

            Catch ex As Exception

            End Try
        Next

        RaiseEvent OnSyncStatusChange(DMGuid, st, bRunning, bupdatedone)

        ' oXPEService can be Nothing here, so the cached versions are refreshed only when it is
        ' set.
        If oXPEService IsNot Nothing Then
            oXPEService.UpdateCachedVersionsResponse()
        End If

    End Sub

    Public Sub DataUpdatedFromDataManagerOrImport(ht As Hashtable) Implements IXPressEntryCommonAPI.DataUpdatedFromDataManagerOrImport

        For Each client As KeyValuePair(Of String, IXPressEntryAPICallbacks) In connectedClients.Values
            Try

                client.Value.DataUpdatedFromDataManagerOrImport(ht)

            Catch ex As Exception

            End Try
        Next

        RaiseEvent OnDataUpdatedFromDataManagerOrImport(ht)

        UpdateCachedVersionsResponse()

    End Sub

    Public Sub SettingsSaved(settings As cSettingsVariables) Implements IXPressEntryCommonAPI.SettingsSaved

        For Each client As KeyValuePair(Of String, IXPressEntryAPICallbacks) In connectedClients.Values
            Try

                client.Value.SettingsSaved(settings)

            Catch ex As Exception

            End Try
        Next

        RaiseEvent OnSettingsSaved(settings)

    End Sub

    Public Sub UDFsUpdated(lUDFs As List(Of UDFData)) Implements IXPressEntryCommonAPI.UDFsUpdated

        SyncLock g_UDFLockObject
            ' The list reference itself is stored. Code still holding the previous reference keeps
            ' seeing the old list.
            g_UDF = lUDFs
        End SyncLock

        For Each client As KeyValuePair(Of String, IXPressEntryAPICallbacks) In connectedClients.Values
            Try

                client.Value.UDFsUpdated(lUDFs)

            Catch ex As Exception

            End Try
        Next

        RaiseEvent OnUDFsUpdated(lUDFs)

    End Sub

#Region "Muster"


    ''' <summary>
    ''' This always returns True and never sets sErr.
    ''' </summary>
    Public Function CancelMuster(iMusterSiteID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.CancelMuster

        WriteLog("CancelMuster " & iMusterSiteID, LOG_TYPE.INFORMATION, LOG_SOURCE.API)

        CancelMuster(iMusterSiteID)

        ZoneOccupanciesChanged()

        Return True

    End Function

    Public Function FinishMuster(iMusterSiteID As Integer, iExistingMusterID As Integer, sMusterName As String, sMusterDescription As String, bExisting As Boolean, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.FinishMuster

        WriteLog("FinishMuster " & iMusterSiteID, LOG_TYPE.INFORMATION, LOG_SOURCE.API)

        ' The argument order differs from this method's parameters: bExisting comes before
        ' iExistingMusterID here.
        FinishMuster(iMusterSiteID, sMusterName, sMusterDescription, bExisting, iExistingMusterID, Nothing, Nothing)

        ZoneOccupanciesChanged()

        Return True

    End Function

    Public Sub MusterFinishedByHTTPServer(iMusterID As Integer) Implements IXPressEntryCommonAPI.MusterFinishedByHTTPServer

        ZoneOccupanciesChanged()

        UpdateCachedVersionsResponse()

    End Sub

    Public Function ResetMuster(iMusterSiteID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.ResetMuster

        WriteLog("ResetMuster " & iMusterSiteID, LOG_TYPE.INFORMATION, LOG_SOURCE.API)

        ' Only activities not yet attached to a finished muster and not already deleted are reset.
        ' A site id of zero or less resets every site.
        Dim sWhere As String = "muster_id IS NULL AND deleted_at IS NULL"

        If iMusterSiteID > 0 Then
            sWhere &= String.Format(" AND (muster_site_id = {0})", iMusterSiteID)
        End If

        ' Occupancy must be restored before the activities are soft-deleted below. The IN filter
        ' reads muster_activities rows through sWhere, and once deleted_at is set those rows no
        ' longer match, so swapping the two updates would restore nobody.
        Dim sSQLUpdateOccupancy As String = "UPDATE user_occupancy set updated_at=NOW(), current_zone_timestamp=NOW(), deleted_at=NULL, current_zone_id=(SELECT TOP 1 zone_start_id from muster_activities where user_id=user_occupancy.id )
              where user_occupancy.id IN (SELECT user_id from muster_activities where " & sWhere & ")"

        ' A negative result means failure. Failures are only logged, and the method still returns
        ' True.
        If ExecuteNonQuery(sSQLUpdateOccupancy, sErr, Nothing, Nothing, 0) < 0 Then
            AddToAppSpecificDatabaseLog("Error resetting users to their original locations - Error Updating ser_occupancy: " & sErr, LOGTYPES.ERR, LOGSOURCES.XPressEntry)
        End If

        Dim sSQLDelMusterActivities = "UPDATE muster_activities SET deleted_at=NOW(), updated_at=NOW() WHERE " & sWhere

        If ExecuteNonQuery(sSQLDelMusterActivities, sErr, Nothing, Nothing, 0) < 0 Then
            AddToAppSpecificDatabaseLog("Error deleting muster activity records: " & sErr, LOGTYPES.ERR, LOGSOURCES.XPressEntry)
        End If

        ZoneOccupanciesChanged()

        Return True

    End Function

    Public Function MusterUser(iMusterSiteID As Integer, iStartZoneID As Integer, iMusterZoneID As Integer, dtTime As Date, iUserID As Integer, sUsername As String, iBadgeID As Integer, sBadgeNo As String, iReaderID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntryAPI.MusterUser

        Dim sMessage As String = ""

        If iReaderID <= 0 Then
            iReaderID = modDatabaseXPE.FindOrCreateServerReader(Nothing, Nothing, sMessage)
        End If

        Dim sFirstName As String = ""
        Dim sLastName As String = ""

        ' The name is expected as "Last, First". For example, "Smith, Jo" gives last name "Smith"
        ' and first name " Jo" with its leading space kept. Without a comma both names stay empty,
        ' and parts after the second are ignored.
        Dim arrUser As String() = sUsername.Split(","c)


        If arrUser.Length > 1 Then
            sLastName = arrUser(0)
            sFirstName = arrUser(1)
        End If

        ' The time is formatted with a "+0000" suffix and is not converted, so dtTime should
        ' already be UTC. Unlike MusterUsers, this format sends current_zone_id and leaves
        ' use_badge_no_instead_of_user_id empty.
        Dim sFmt As String = "&request=muster&user_id={0}&door_id=-1&reader_id={1}&timestamp={2}&enter_exit=3&badge_no={3}&message_content=&first_name={4}&last_name={5}&zone_id={6}&use_badge_no_instead_of_user_id=&raw_badge_data=&activity_form_data=&host_name=&muster_site_id={7}&current_zone_id={8}"
        Dim arrMusterActivities As String() = New String(0) {}

        arrMusterActivities(0) = String.Format(sFmt, iUserID, iReaderID, dtTime.ToString("yyyy-MM-dd HH:mm:ss") & "+0000", sBadgeNo, sFirstName, sLastName, iMusterZoneID, iMusterSiteID, iStartZoneID)

        Dim bRetVal As Boolean = False

        Try

            ' True means the entry reached AddToActivityQueue without an exception. It is not yet
            ' written to muster_activities.
            AddToActivityQueue(arrMusterActivities.ToList, sMessage)

            WriteLog("MusterUser Called", LOG_TYPE.INFORMATION, LOG_SOURCE.API)

            bRetVal = True

        Catch exAll As Exception

            sErr = exAll.Message

            bRetVal = False

        End Try

        Return bRetVal

    End Function

    Public Function MusterUsers(lMusterActivities As List(Of MusterActivityData), ByRef sErr As String) As Boolean Implements IXPressEntryAPI.MusterUsers

        Dim arrMusterActivities As New List(Of String)

        Dim sMessage As String = ""

        For Each act As MusterActivityData In lMusterActivities

            Dim iReaderID As Integer = act.reader_id

            ' FindOrCreateServerReader is called again for each activity that lacks a reader.
            If iReaderID <= 0 Then
                iReaderID = modDatabaseXPE.FindOrCreateServerReader(Nothing, Nothing, sMessage)
            End If

            Dim sFirstName As String = ""
            Dim sLastName As String = ""

            Dim arrUser As String() = act.user_name.Split(","c)

            If arrUser.Length > 1 Then
                sLastName = arrUser(0)
                sFirstName = arrUser(1)
            End If

            ' The batch format sets use_badge_no_instead_of_user_id=1, takes zone_id from
            ' zone_end_id and sends no current_zone_id.
            Dim sFmt As String = "&request=muster&user_id={0}&door_id=-1&reader_id={1}&timestamp={2}&enter_exit=3&badge_no={3}&message_content=&first_name={4}&last_name={5}&zone_id={6}&use_badge_no_instead_of_user_id=1&raw_badge_data=&activity_form_data=&host_name=&muster_site_id={7}"

            arrMusterActivities.Add(String.Format(sFmt, act.user_id, iReaderID, act.timestamp.ToString("yyyy-MM-dd HH:mm:ss") & "+0000", act.badge_no, sFirstName, sLastName, act.zone_end_id, act.muster_site_id))

        Next

        Dim bRetVal As Boolean = False

        ' An empty input list returns False and leaves sErr unchanged.
        If arrMusterActivities.Count > 0 Then
            Try

                AddToActivityQueue(arrMusterActivities, sMessage)

                WriteLog("MusterUser Called. " & arrMusterActivities.Count & " activities added", LOG_TYPE.INFORMATION, LOG_SOURCE.API)

                bRetVal = True

            Catch exAll As Exception

                sErr = exAll.Message

                bRetVal = False

            End Try
        End If

        Return bRetVal

    End Function

    Public Function AddMusterActivitiesForUsersInMusterZones(iMusterSiteID As Integer, conn As DbConnection, trans As DbTransaction, iReaderID As Integer, ByRef lActivities As List(Of ActivityData), sMessage As String, ByRef sErr As String) As Boolean

        Dim bOK As Boolean = True

        ' Only people whose current zone is an indoor muster point are selected. The WHERE on
        ' user_occupancy means users without an occupancy row are excluded despite the LEFT JOIN.
        ' A user with no live badge gets badge_id -1 and badge_no "".
        Dim dt As DataTable = modDatabase.GetDataTableBySQL("SELECT user_occupancy.id, first_name, last_name, user_occupancy.current_zone_id, 
                         (SELECT TOP 1 id FROM badges WHERE user_id = users.id AND deleted_at IS NULL) as badge_id,
                         (SELECT TOP 1 badge_no FROM badges WHERE user_id = users.id AND deleted_at IS NULL) as badge_no 
                         FROM users LEFT JOIN user_occupancy on user_occupancy.id=users.id WHERE user_occupancy.current_zone_id IN (SELECT id FROM zones WHERE is_muster_point <> 0 AND zone_outside=0 AND deleted_at IS NULL) AND users.deleted_at IS NULL", conn, trans, sErr)

        If dt IsNot Nothing Then

            If dt.Rows.Count > 0 Then
                For Each dr As System.Data.DataRow In dt.Rows

                    Dim musterAct As New MusterActivityData
                    ' This builds the "Last, First" form that MusterUser splits back apart.
                    Dim sUsername As String = NullToString(dr("last_name"), "") & ", " & NullToString(dr("first_name"), "")
                    Dim iBadgeID As Integer = NullToInteger(dr("badge_id"), -1)
                    Dim sBadgeNo As String = NullToString(dr("badge_no"), "")
                    Dim iUserID As Integer = NullToInteger(dr("id"), -1)
                    Dim iZone As Integer = NullToInteger(dr("current_zone_id"), -1)

                    ' musterAct is passed in already constructed, so SaveMusterActivity skips its
                    ' reload of the joined row and its InsertActivityForDataManagers call for
                    ' these start-of-muster records.
                    bOK = SaveMusterActivity(iReaderID, iBadgeID, sBadgeNo, Ralvaria.Utilities.cDb.UtcNowForDBInsert, iUserID, -1, sUsername, iZone, iZone, iMusterSiteID, musterAct, sMessage, conn, trans, sErr)

                    If musterAct IsNot Nothing AndAlso bOK <> False Then
                        lActivities.Add(musterAct)
                    Else
                        AddToAppSpecificDatabaseLog("Failed to Insert Muster Activity on Start Muster: " & sErr & vbCrLf & vbCrLf &
                                                        "Reader ID: " & iReaderID & vbCrLf &
                                                        "Badge ID: " & iBadgeID & vbCrLf &
                                                        "Badge Number: " & sBadgeNo & vbCrLf &
                                                        "User ID: " & iUserID & vbCrLf &
                                                        "Current Zone ID: " & iZone, LOGTYPES.ERR, LOGSOURCES.XPressEntryServer)
                    End If

                Next
            End If
        Else
            ' A Nothing table from the query is reported as failure. An empty table returns True.
            bOK = False
        End If

        Return bOK

    End Function

    ''' <summary>
    ''' When conn is Nothing, this opens its own connection with a ReadCommitted transaction,
    ''' commits if no exception occurs, rolls back on an exception and disposes both. With a
    ''' caller's connection, the caller owns commit and rollback.
    ''' </summary>
    Public Function SaveMusterActivity(iReaderID As Integer, iBadgeID As Integer, sBadgeNo As String, sTimestamp As String, iUserID As Integer, ByRef iDoorID As Integer, sUserName As String, ByRef iStartZone As Integer, ByRef iEndZone As Integer, iMusterSiteID As Integer, ByRef musterAct As MusterActivityData, ByRef sMessage As String, conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean

        Dim bReturnValue As Boolean = True
        Dim strsql As String = ""
        Dim bNewConnection As Boolean = False

        Try

            If conn Is Nothing Then
                bNewConnection = True
                conn = NewDBConnection(g_sConn, g_iConnType)
                conn.Open()
                trans = conn.BeginTransaction(IsolationLevel.ReadCommitted)
            End If

            'there is a check to prevent duplicate entries.....so we should not double insert

            Dim listCheckParams As New List(Of DbParameter)
            listCheckParams.Add(NewDbParameter("reader_id", DbType.Int32, iReaderID, -1))
            listCheckParams.Add(NewDbParameter("zone_start_id", DbType.Int32, iStartZone, -1))
            listCheckParams.Add(NewDbParameter("zone_end_id", DbType.Int32, iEndZone, -1))
            listCheckParams.Add(NewDbParameter("badge_no", DbType.String, sBadgeNo, -1))
            listCheckParams.Add(NewDbParameter("timestamp", DbType.String, sTimestamp, -1))
            listCheckParams.Add(NewDbParameter("user_name", DbType.String, sUserName, -1))
            listCheckParams.Add(NewDbParameter("user_id", DbType.Int32, iUserID, -1))

            ' A duplicate is an exact match on all seven fields. It returns True with sErr set and
            ' musterAct unchanged, and occupancy is not updated.
            Dim sSQLCheck As String = "SELECT id FROM muster_activities WHERE (reader_id=@reader_id) AND (zone_start_id=@zone_start_id) AND (zone_end_id=@zone_end_id) AND (badge_no=@badge_no) AND (timestamp = @timestamp) AND (user_name = @user_name) AND (user_id=@user_id) LIMIT 1"

            If DoRecordsExist(sSQLCheck, listCheckParams, conn, trans, "") Then
                sErr = "Duplicate entry....drop it, but return success"
                ' Exit Try skips the commit and only the Finally block runs. Nothing has been
                ' written at this point.
                Exit Try
            End If

            If sUserName.Length > 255 Then sUserName = sUserName.Substring(0, 255)

            Dim listParams As New List(Of DbParameter)

            If sUserName.Length > 255 Then
                DatabaseLogger.AddToDatabaseLog("Muster Activity User Name too long. truncated to 255 characters from: " & sUserName, LOG_TYPE.WARNING, LOG_SOURCE.API)
                sUserName = sUserName.Substring(0, 255)
            End If

            ' Badge numbers over 255 characters are logged as a warning and cut to their first 255
            ' characters.
            If sBadgeNo.Length > 255 Then
                DatabaseLogger.AddToDatabaseLog("Muster Activity badge number too long. truncated to 255 characters from: " & sBadgeNo, LOG_TYPE.WARNING, LOG_SOURCE.API)
                sBadgeNo = sBadgeNo.Substring(0, 255)
            End If

            listParams.Add(NewDbParameter("reader_id", DbType.Int32, iReaderID, -1))
            listParams.Add(NewDbParameter("badge_no", DbType.String, sBadgeNo, -1))
            listParams.Add(NewDbParameter("timestamp", DbType.String, sTimestamp, -1))
            listParams.Add(NewDbParameter("user_id", DbType.Int32, iUserID, -1))
            listParams.Add(NewDbParameter("zone_start_id", DbType.Int32, iStartZone, -1))
            listParams.Add(NewDbParameter("zone_end_id", DbType.Int32, iEndZone, -1))
            listParams.Add(NewDbParameter("user_name", DbType.String, sUserName, -1))
            listParams.Add(NewDbParameter("muster_site_id", DbType.Int32, iMusterSiteID, -1))
            strsql = "INSERT INTO muster_activities (reader_id, badge_no, timestamp, user_id, zone_start_id, zone_end_id, user_name, muster_site_id, created_at, updated_at) VALUES (@reader_id, @badge_no, @timestamp, @user_id, @zone_start_id, @zone_end_id, @user_name, @muster_site_id,NOW(),NOW());"

            Dim iRows As Integer = ExecuteNonQuery(strsql, listParams, sErr, conn, trans)

            If iRows > 0 Then

                sErr = "Record Inserted : " & strsql

                ' The identity is read straight after the insert on the same connection and
                ' transaction. Any other insert placed in between would make this return that
                ' row's id instead.
                Dim iMusterActivityID As Integer = ExecuteScalarQuery(SQL_LAST_INSERTED_IDENTITY(conn), g_sConn, conn, trans, "")

                'If we can get a door ID from the reader ID passed, use it
                Dim sDoorID As String = GetFieldFromID(iReaderID, "readers", "door_id", "", conn, trans, "id", "", True)
                Dim sZoneOccupied As String = GetFieldFromField(iUserID, "user_occupancy", "current_zone_id", "", conn, trans, "id", "")

                If sDoorID = "" OrElse sDoorID = -1 Then
                    'Make this -1 so that we don't accidentally save zero or something like that
                    iDoorID = -1
                Else
                    iDoorID = CInt(sDoorID)
                End If

                ' This runs only when the caller passed no musterAct. The inserted row is then
                ' reloaded with its zone, reader, company and user names and handed to the
                ' external data managers. A caller-supplied musterAct is not refreshed from the
                ' database.
                If musterAct Is Nothing Then
                    Dim dr As DataRowCollection = modDatabase.GetDataRowsBySQL("SELECT ma.* ,z1.name as came_from_zone_name,z2.name as scanned_zone_name,readers.name as reader_name, companies.name as company_name, users.first_name, users.last_name, users.picture_id  from muster_activities ma LEFT JOIN readers on readers.id=ma.reader_id LEFT JOIN users on users.id=ma.user_id LEFT JOIN companies on companies.id=users.company_id LEFT JOIN zones z1 on z1.id=ma.zone_start_id LEFT JOIN zones z2 on z2.id=ma.zone_end_id where ma.id=" & iMusterActivityID, conn, trans, sErr, -1)

                    If dr IsNot Nothing AndAlso dr.Count > 0 Then
                        musterAct = New MusterActivityData(dr(0), True)
                    End If

                    If bReturnValue AndAlso g_ExternalDataManager IsNot Nothing Then
                        g_ExternalDataManager.InsertActivityForDataManagers(iMusterActivityID, modXPEModelDataTypes.ActivityType.MUSTER_ACTIVITY, musterAct, conn, trans)
                    End If
                End If

                ' Occupancy is saved only for positive user ids. Its result becomes this method's
                ' return value.
                If iUserID > 0 Then
                    'Save the user occupancy on this record
                    sErr = ""
                    bReturnValue = SaveUserOccupancy(New UserLastZoneData(musterAct), conn, trans, sErr)
                Else
                    'do not set other occupancy to -1
                End If

            Else

                sErr = "SQL did not insert entry : " & sErr

                bReturnValue = False

            End If

            ' This commits whenever no exception was thrown, including when the insert affected no
            ' rows and bReturnValue is False.
            If bNewConnection AndAlso trans IsNot Nothing Then
                trans.Commit()
            End If

        Catch ex As Exception

            bReturnValue = False
            sErr = "Save Muster Activity : " & ex.Message & " : " & strsql

            If bNewConnection AndAlso trans IsNot Nothing Then
                trans.Rollback()
            End If

        Finally
            ' Only a connection opened here is closed. conn and trans are ByVal, so setting them
            ' to Nothing does not touch the caller's objects.
            If bNewConnection AndAlso conn IsNot Nothing Then
                If trans IsNot Nothing Then
                    trans.Dispose()
                    trans = Nothing
                End If

                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If

                conn.Dispose()
                conn = Nothing

            End If
        End Try

        Return bReturnValue

    End Function

#End Region

End Class
