' Relays reader and door status changes to the web socket stream, every connected callback client
' and local event handlers, and carries the zone manager muster operations. Cancel and reset
' change muster state in the database and then announce that zone occupancies changed. MusterUser
' and MusterUsers do not write to the database directly; they build query-string activity records
' and pass them to AddToActivityQueue. AddMusterActivitiesForUsersInMusterZones and
' SaveMusterActivity write directly. For each user found in an indoor muster zone, the first calls
' the second, which removes duplicates, inserts the row, reads it back, notifies external data
' managers and updates the user's occupancy.
Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Linq
Imports System.Xml.XPath
Imports System.IO
Imports System.IO.Compression

Imports System.Drawing
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Security.Cryptography
Imports Ralvaria.Utilities
Imports Ralvaria.RFID
Imports Ralvaria.Models
Imports Ralvaria.Alerts
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Encryption
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities.JSON
Imports Ralvaria.Utilities.Serialization
Imports Ralvaria.Email
Imports Ralvaria.Controls
Imports XPressReports
Imports Humanizer
Imports XPressEntry
Imports XPressBadge.Controls
Imports System.Threading.Tasks.Task
Imports XPressReportsBackend.cExcelWriter
Imports System.ComponentModel


Partial Public Class cXPEServiceHost
    Implements IXPressEntryAPI
    Implements IXPressEntryAPICallbacks
    Implements IXPressEntryCommonAPI

#Region "XPressEntryAPICallbacks"

    ''' <summary>
    ''' A Nothing reader is ignored. Otherwise the change goes out in a fixed order: web socket
    ''' stream, log entry, each connected client, and then the local OnReaderDoorChanged event.
    ''' </summary>
    Public Sub ReaderDoorChanged(r As ReaderData) Implements IXPressEntryAPICallbacks.ReaderDoorChanged, IXPressEntryAPI.ReaderDoorChanged
        Dim sError As String = ""

        If Not r Is Nothing Then

            ' The web socket server may not exist, so the stream update is skipped when it is
            ' Nothing.
            If (Not oXPEWebSocketServer Is Nothing) Then
                oXPEWebSocketServer.UpdateReaderStreamData(r)
            End If


            Dim sDoorName As String = r.name

            WriteLog("ReaderDoorChanged: " & sDoorName, LOG_TYPE.INFORMATION, LOG_SOURCE.SERVICE)

            ' The values of connectedClients are themselves key/value pairs, so the callback is
            ' reached through c.Value.
            For Each c As KeyValuePair(Of String, IXPressEntryAPICallbacks) In connectedClients.Values
                ' Each client's exceptions are swallowed so that one failed or disconnected client
                ' does not stop delivery to the rest or block the local event.
                Try
                    c.Value.ReaderDoorChanged(r)
                Catch ex As Exception
                End Try
            Next

            RaiseEvent OnReaderDoorChanged(r)
        End If
    End Sub

    ''' <summary>
    ''' Works like ReaderDoorChanged but does not touch the web socket stream or write a log entry.
    ''' It forwards to each client and then raises OnReaderChanged.
    ''' </summary>
    Public Sub ReaderChanged(r As ReaderData) Implements IXPressEntryAPICallbacks.ReaderChanged, IXPressEntryAPI.ReaderChanged
        If Not r Is Nothing Then
            Dim sReaderName As String = r.name

            For Each c As KeyValuePair(Of String, IXPressEntryAPICallbacks) In connectedClients.Values
                Try
                    c.Value.ReaderChanged(r)
                Catch ex As Exception
                End Try
            Next

            RaiseEvent OnReaderChanged(r)

        End If
    End Sub

#End Region ' XPressEntryAPICallbacks


#Region "Zone Manager Callbacks"

    ''' <summary>
    ''' Hands the work to the single-argument CancelMuster overload and then refreshes zone
    ''' occupancies. It always returns True and never sets sErr.
    ''' </summary>
    Public Function CancelMuster(iMusterSiteID As Integer,
                                 ByRef sErr As String) As Boolean Implements IXPressEntryCommonAPI.CancelMuster
        WriteLog("CancelMuster " & iMusterSiteID, LOG_TYPE.INFORMATION, LOG_SOURCE.SERVICE)

        ' This resolves to the overload that takes only the site ID, not to this interface method,
        ' so there is no recursion.
        CancelMuster(iMusterSiteID)

        ZoneOccupanciesChanged()

        Return True
    End Function

    ''' <summary>
    ''' Failures from either SQL statement are only written to the database log. The function still
    ''' refreshes occupancies and returns True.
    ''' </summary>
    Public Function ResetMuster(iMusterSiteID As Integer,
                                ByRef sErr As String) As Boolean Implements IXPressEntryCommonAPI.ResetMuster
        WriteLog("ResetMuster " & iMusterSiteID, LOG_TYPE.INFORMATION, LOG_SOURCE.SERVICE)

        'clear any muster activity that has not been " finalized " because a zone manager logged in (but an admin in the office closed out the muster)
        'need to reset the users to their original zone (before they were scanned by the muster zone manager)
        'Reset muster needs to work the same as ClearAllOccupancy

        Dim sWhere As String = "muster_id IS NULL AND deleted_at IS NULL"
        ' A site ID of zero or less leaves the filter unscoped, so the reset covers every site.
        ' For example, ID 5 produces "muster_id IS NULL AND deleted_at IS NULL AND (muster_site_id
        ' = 5)".
        If iMusterSiteID > 0 Then
            sWhere &= String.Format(" AND (muster_site_id = {0})", iMusterSiteID)
        End If

        'original user current location before the muster sweep
        Dim sUserUpdateQuery As String = $"UPDATE user_occupancy set updated_at=NOW(), current_zone_timestamp=NOW(), deleted_at=NULL, current_zone_id=(SELECT TOP 1 zone_start_id from muster_activities where user_id=user_occupancy.id )
              where user_occupancy.id IN (SELECT user_id from muster_activities where {sWhere})"
        ' The users must be restored before the next statement runs. That statement soft-deletes
        ' the same muster_activities rows, and afterwards the deleted_at IS NULL filter would no
        ' longer match them. A negative row count from ExecuteNonQuery is treated as failure.
        If modDatabase.ExecuteNonQuery(sUserUpdateQuery, sErr, Nothing, Nothing, 0) < 0 Then
            AddToAppSpecificDatabaseLog("Error resetting users to their original locations - Error Updating ser_occupancy: " & sErr, LOG_TYPE.ERROR, LOG_SOURCE.SYSTEM)
        End If

        ' Soft-deletes the rows by setting deleted_at, so they stay in the table but drop out of
        ' any query that filters on deleted_at IS NULL.
        Dim sUpdateQuery As String = $"UPDATE muster_activities SET deleted_at=NOW(), updated_at=NOW() WHERE {sWhere}"
        If modDatabase.ExecuteNonQuery(sUpdateQuery, sErr, Nothing, Nothing, 0) < 0 Then
            AddToAppSpecificDatabaseLog("Error deleting muster activity records: " & sErr, LOG_TYPE.ERROR, LOG_SOURCE.SYSTEM)
        End If

        ' Called after both statements so that listeners see the restored zones.
        ZoneOccupanciesChanged()

        Return True
    End Function

    ''' <summary>
    ''' Builds one query-string activity and queues it rather than inserting it. The "+0000" suffix
    ''' marks the timestamp as UTC, so dtTime is expected to already be in UTC.
    ''' </summary>
    Public Function MusterUser(iMusterSiteID As Integer,
                               iStartZoneID As Integer,
                               iMusterZoneID As Integer,
                               dtTime As Date,
                               iUserID As Integer,
                               sUsername As String,
                               iBadgeID As Integer,
                               sBadgeNo As String,
                               iReaderID As Integer,
                               ByRef sErr As String) As Boolean Implements IXPressEntryAPI.MusterUser

        Dim sConn As String = ""

        ' A reader ID of zero or less is replaced by a server reader that FindOrCreateServerReader
        ' finds or creates. That call also fills sConn, which is then passed to
        ' AddToActivityQueue.
        If iReaderID <= 0 Then
            iReaderID = FindOrCreateServerReader(Nothing, Nothing, sConn)
        End If

        Dim sLastName As String = ""
        Dim sFirstName As String = ""

        'Activity Name is lastName, firstName...compresed to a single string
        Dim sNames() As String = sUsername.Split(",")

        ' A username without a comma leaves both name fields empty. Only the first two
        ' comma-separated parts are used.
        If sNames.Length > 1 Then
            sFirstName = sNames(0)
            sLastName = sNames(1)
        End If

        ' Placeholders {0} to {8} map in order to user, reader, timestamp, badge number, first
        ' name, last name, muster zone, muster site and start zone. enter_exit is fixed at 3 and
        ' door_id at -1.
        Dim sActivity As String = "&request=muster&user_id={0}&door_id=-1&reader_id={1}&timestamp={2}&enter_exit=3&badge_no={3}" &
            "&message_content=&first_name={4}&last_name={5}&zone_id={6}" &
            "&use_badge_no_instead_of_user_id=&raw_badge_data=&activity_form_data=&host_name=" &
            "&muster_site_id={7}&current_zone_id={8}"

        ' Exactly one activity string is built, then turned into a list because AddToActivityQueue
        ' takes a list.
        Dim lActivities() As String = {String.Format(sActivity, iUserID, iReaderID, dtTime.ToString("yyyy-MM-dd HH:mm:ss") & "+0000",
                                                     sBadgeNo, sLastName, sFirstName, iMusterZoneID, iMusterSiteID, iStartZoneID)}

        ' sErr is set only when queuing throws. The log line and True are reached only after a
        ' successful queue.
        Try
            AddToActivityQueue(lActivities.ToList, sConn)

            WriteLog("MusterUser Called", LOG_TYPE.INFORMATION, LOG_SOURCE.SERVICE)
            Return True
        Catch ex As Exception

            sErr = ex.Message
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Batch version of MusterUser. It builds one activity string per item and queues them all in
    ''' one AddToActivityQueue call. An empty list queues nothing and falls through to the Boolean
    ''' default of False.
    ''' </summary>
    Public Function MusterUsers(lMusterActivities As List(Of MusterActivityData), ByRef sErr As String) As Boolean Implements IXPressEntryCommonAPI.MusterUsers
        Dim lActivityStrings As New List(Of String)
        Dim sConn As String = ""


        For Each act As MusterActivityData In lMusterActivities
            Dim iReaderID As Integer = act.reader_id

            ' Each item without a reader gets its own FindOrCreateServerReader call, and all of
            ' those calls share one sConn.
            If iReaderID <= 0 Then
                iReaderID = FindOrCreateServerReader(Nothing, Nothing, sConn)
            End If

            Dim sLastName As String = ""
            Dim sFirstName As String = ""

            'Activity Name is lastName, firstName...compresed to a single string
            Dim sNames() As String = act.user_name.Split(",")
            If sNames.Length > 1 Then
                sFirstName = sNames(0)
                sLastName = sNames(1)
            End If

            ' Unlike MusterUser, this sets use_badge_no_instead_of_user_id=1 and sends no
            ' current_zone_id. The zone_id slot takes the item's zone_end_id.
            Dim sActivity As String = "&request=muster&user_id={0}&door_id=-1&reader_id={1}&timestamp={2}&enter_exit=3&badge_no={3}" &
                "&message_content=&first_name={4}&last_name={5}&zone_id={6}" &
                "&use_badge_no_instead_of_user_id=1&raw_badge_data=&activity_form_data=&host_name=" &
                "&muster_site_id={7}"

            lActivityStrings.Add(String.Format(sActivity, act.user_id, iReaderID, act.timestamp.ToString("yyyy-MM-dd HH:mm:ss") & "+0000",
                                               act.badge_no, sLastName, sFirstName, act.zone_end_id, act.muster_site_id))


        Next

        ' sErr is set only if queuing the whole batch throws. In that case no per-item result is
        ' reported.
        If lActivityStrings.Count > 0 Then
            Try
                AddToActivityQueue(lActivityStrings, sConn)

                WriteLog("MusterUser Called. " & lActivityStrings.Count & " activities added", LOG_TYPE.INFORMATION, LOG_SOURCE.SERVICE)
                Return True
            Catch ex As Exception

                sErr = ex.Message

                Return False

            End Try
        End If
    End Function

    ''' <summary>
    ''' Runs in the caller's connection and transaction. It creates one muster activity for each
    ''' non-deleted user whose current zone is a non-deleted muster-point zone with zone_outside =
    ''' 0. Each created record is appended to lActivities. The return value is False when the user
    ''' query returns Nothing; otherwise it is the result of the last SaveMusterActivity call, so
    ''' earlier per-user failures show up only in the log. If no users are found, the result is True
    ''' and nothing is added.
    ''' </summary>
    Public Function AddMusterActivitiesForUsersInMusterZones(iMusterSiteID As Integer,
                                                             conn As DbConnection,
                                                             trans As DbTransaction,
                                                             iReaderID As Integer,
                                                             ByRef lActivities As List(Of ActivityData),
                                                             sMessage As String,
                                                             ByRef sErr As String) As Boolean

        'Muster sign in multiuser
        'If someone comes into the muster zone after somehow breaching the ZM checkin or evacuation, then 
        'Start a muster with just the muster zone sign in

        Dim bRet As Boolean = True

        'Get the users currently in muster zones
        Dim dtUsers As DataTable = modDatabase.GetDataTableBySQL("SELECT user_occupancy.id, first_name, last_name, user_occupancy.current_zone_id, 
                         (SELECT TOP 1 id FROM badges WHERE user_id = users.id AND deleted_at IS NULL) as badge_id,
                         (SELECT TOP 1 badge_no FROM badges WHERE user_id = users.id AND deleted_at IS NULL) as badge_no 
                         FROM users LEFT JOIN user_occupancy on user_occupancy.id=users.id WHERE user_occupancy.current_zone_id IN (SELECT id FROM zones WHERE is_muster_point <> 0 AND zone_outside=0 AND deleted_at IS NULL) AND users.deleted_at IS NULL", conn, trans, sErr)

        'Create the muster activities for those users
        If dtUsers IsNot Nothing Then

            If dtUsers.Rows.Count > 0 Then
                For Each dr As DataRow In dtUsers.Rows

                    Dim actNew As New MusterActivityData
                    ' The name is stored as "last, first". A missing name part becomes an empty
                    ' string.
                    Dim sUserName As String = modGeneral.NullToString(dr("last_name"), "") & ", " & modGeneral.NullToString(dr("first_name"), "") 'last name, first name
                    Dim iBadgeID As Integer = modGeneral.NullToInteger(dr("badge_id"), -1)
                    Dim sBadgeNo As String = modGeneral.NullToString(dr("badge_no"), "")
                    Dim iUserID As Integer = modGeneral.NullToInteger(dr("id"), -1)
                    Dim iCurrentZoneId As Integer = modGeneral.NullToInteger(dr("current_zone_id"), -1)

                    'muster_site_id is actually muster zone id here
                    bRet = SaveMusterActivity(iReaderID, iBadgeID, sBadgeNo, Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert(), iUserID, -1, sUserName, iCurrentZoneId, iCurrentZoneId, iMusterSiteID, actNew, sMessage, conn, trans, sErr)

                    ' Each user is passed to SaveMusterActivity with the current zone as both
                    ' start and end zone, a door ID of -1 and a fresh UTC timestamp.
                    If actNew IsNot Nothing AndAlso bRet <> False Then

                        lActivities.Add(actNew)

                    Else

                        'Add to Download log so we catch this on sites with DLs
                        AddToAppSpecificDatabaseLog("Failed to Insert Muster Activity on Start Muster: " & sErr & vbCrLf & vbCrLf &
                                                    "Reader ID: " & iReaderID & vbCrLf &
                                                    "Badge ID: " & iBadgeID & vbCrLf &
                                                    "Badge Number: " & sBadgeNo & vbCrLf &
                                                    "User ID: " & iUserID & vbCrLf &
                                                    "Current Zone ID: " & iCurrentZoneId,
                                                    LOG_TYPE.ERROR, LOG_SOURCE.API)

                    End If


                Next
            End If
        Else
            ' A Nothing table means the query failed, not that there were no users. An empty
            ' result is handled above and returns True.
            bRet = False
        End If


        Return bRet
    End Function

    ''' <summary>
    ''' Saves one muster activity and updates the user's occupancy. When conn is Nothing, it opens
    ''' its own ReadCommitted transaction, commits or rolls it back, and disposes it. A connection
    ''' passed in by the caller is used as is, and committing it is left to the caller. iDoorID is
    ''' filled from the reader's door, and musterAct is filled only when the caller passed Nothing.
    ''' </summary>
    Public Function SaveMusterActivity(iReaderID As Integer, iBadgeID As Integer, sBadgeNo As String, sTimestamp As String, iUserID As Integer, ByRef iDoorID As Integer, sUserName As String, ByRef iStartZone As Integer, ByRef iEndZone As Integer, iMusterSiteID As Integer, ByRef musterAct As MusterActivityData, ByRef sMessage As String, conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean

        Dim bRet As Boolean = True
        Dim sSql As String = ""
        Dim bLocalTransaction As Boolean = False
        Try
            ' conn and trans are ByVal, so the locally created connection never reaches the
            ' caller. The Finally block has to dispose it.
            If (conn Is Nothing) Then
                bLocalTransaction = True
                conn = modDatabase.NewDBConnection(modDatabase.g_sConn, modDatabase.g_iConnType)
                conn.Open()
                trans = conn.BeginTransaction(IsolationLevel.ReadCommitted)
            End If

            ' The duplicate check matches seven fields and leaves out muster_site_id, so identical
            ' scans are dropped even when the site differs.
            Dim lDupParam As New List(Of DbParameter)
            lDupParam.Add(modDatabase.NewDbParameter("reader_id", DbType.Int32, iReaderID, -1))
            lDupParam.Add(modDatabase.NewDbParameter("zone_start_id", DbType.Int32, iStartZone, -1))
            lDupParam.Add(modDatabase.NewDbParameter("zone_end_id", DbType.Int32, iEndZone, -1))
            lDupParam.Add(modDatabase.NewDbParameter("badge_no", DbType.String, sBadgeNo, -1))
            lDupParam.Add(modDatabase.NewDbParameter("timestamp", DbType.String, sTimestamp, -1))
            lDupParam.Add(modDatabase.NewDbParameter("user_name", DbType.String, sUserName, -1))
            lDupParam.Add(modDatabase.NewDbParameter("user_id", DbType.Int32, iUserID, -1))

            Dim sDupCheckQuery As String = "SELECT id FROM muster_activities WHERE (reader_id=@reader_id" &
                    ") AND (zone_start_id=@zone_start_id" &
                    ") AND (zone_end_id=@zone_end_id" &
                    ") AND (badge_no=@badge_no" &
                    ") AND (timestamp = @timestamp" &
                    ") AND (user_name = @user_name" &
                    ") AND (user_id=@user_id" &
                    ") LIMIT 1"

            Dim sDupError As String = ""

            ' A separate error string is used so that a failed check does not overwrite sErr.
            If modDatabase.DoRecordsExist(sDupCheckQuery,
                                          lDupParam,
                                          conn,
                                          trans,
                                          sDupError) Then
                ' A duplicate counts as success. The early Return still runs Finally, which
                ' disposes a local transaction without committing it; nothing has been written at
                ' this point.
                sErr = "Duplicate entry....drop it, but return success"
                Return True
            End If

            ' Values are cut to 255 characters so the insert does not fail on column size. For
            ' example, a 300-character badge number is stored as its first 255 characters.
            If (sUserName.Length > 255) Then
                sUserName = sUserName.Substring(0, 255)
            End If

            Dim lParam As List(Of DbParameter) = New List(Of DbParameter)()

            ' Truncate Message to fit the DB column size
            ' Prevents complete failure when inserting to the DB
            If (sUserName.Length > 255) Then
                DatabaseLogger.AddToDatabaseLog($"Muster Activity User Name too long. truncated to 255 characters from: {sUserName}", LOG_TYPE.WARNING, LOG_SOURCE.SERVICE)
                sUserName = sUserName.Substring(0, 255)
            End If

            If (sBadgeNo.Length > 255) Then
                DatabaseLogger.AddToDatabaseLog($"Muster Activity badge number too long. truncated to 255 characters from: {sBadgeNo}", LOG_TYPE.WARNING, LOG_SOURCE.SERVICE)
                sBadgeNo = sBadgeNo.Substring(0, 255)
            End If

            lParam.Add(modDatabase.NewDbParameter("reader_id", DbType.Int32, iReaderID, -1))
            lParam.Add(modDatabase.NewDbParameter("badge_no", DbType.String, sBadgeNo, -1))
            lParam.Add(modDatabase.NewDbParameter("timestamp", DbType.String, sTimestamp, -1))
            lParam.Add(modDatabase.NewDbParameter("user_id", DbType.Int32, iUserID, -1))
            lParam.Add(modDatabase.NewDbParameter("zone_start_id", DbType.Int32, iStartZone, -1))
            lParam.Add(modDatabase.NewDbParameter("zone_end_id", DbType.Int32, iEndZone, -1))
            lParam.Add(modDatabase.NewDbParameter("user_name", DbType.String, sUserName, -1))
            lParam.Add(modDatabase.NewDbParameter("muster_site_id", DbType.Int32, iMusterSiteID, -1))


            ' created_at and updated_at come from the database clock through NOW(), while
            ' timestamp is the string supplied by the caller.
            sSql = "INSERT INTO muster_activities (reader_id, badge_no, timestamp, user_id, zone_start_id, zone_end_id, user_name, muster_site_id, created_at, updated_at) VALUES (@reader_id, @badge_no, @timestamp, @user_id, @zone_start_id, @zone_end_id, @user_name, @muster_site_id,NOW(),NOW());"

            ' Success means at least one affected row. Zero or a negative count sends the method
            ' to the failure branch with bRet False.
            If modDatabase.ExecuteNonQuery(sSql, lParam, sErr, conn, trans) > 0 Then

                ' sErr holds an informational message on success. It is cleared again before the
                ' occupancy update.
                sErr = "Record Inserted : " & sSql

                'Get the new record id. This cannot be calculated since we don't know if there might be other calls (like activity history) coming into the DB at the same time
                Dim iID As Integer = CInt(modDatabase.ExecuteScalarQuery(modDatabase.SQL_LAST_INSERTED_IDENTITY(conn), modDatabase.g_sConn, conn, trans, ""))

                'Read the reader table to get the door ID
                Dim sDoorID As String = modDatabase.GetFieldFromID(iReaderID, "readers", "door_id", "", conn, trans, "id", "", True)

                'Get current occupancy record for this user
                Dim sOccupancyLoc As String = modDatabase.GetFieldFromField(iUserID, "user_occupancy", "current_zone_id", "", conn, trans, "id", "")

                'If no reader then no door returned
                If sDoorID = "" OrElse sDoorID = -1 Then
                    ' A missing door, or one stored as -1, gives iDoorID = -1. Otherwise the text
                    ' is converted to an integer.
                    iDoorID = -1
                Else
                    iDoorID = CInt(sDoorID)
                End If


                ' The joined read-back, including zone, reader, company and user names, and the
                ' external data manager notification both happen only when the caller did not
                ' supply a musterAct.
                If musterAct Is Nothing Then
                    Dim musterActivities As DataRowCollection = modDatabase.GetDataRowsBySQL("SELECT ma.* ,z1.name as came_from_zone_name,z2.name as scanned_zone_name,readers.name as reader_name, companies.name as company_name, users.first_name, users.last_name, users.picture_id " &
                                                                    " from muster_activities ma LEFT JOIN readers on readers.id=ma.reader_id " &
                                                                    "LEFT JOIN users on users.id=ma.user_id LEFT JOIN companies on companies.id=users.company_id " &
                                                                    "LEFT JOIN zones z1 on z1.id=ma.zone_start_id LEFT JOIN zones z2 on z2.id=ma.zone_end_id where ma.id=" & iID, conn, trans, sErr, -1)
                    If musterActivities IsNot Nothing AndAlso musterActivities.Count > 0 Then
                        musterAct = New MusterActivityData(musterActivities.Item(0), True)
                    End If

                    If bRet AndAlso g_ExternalDataManager IsNot Nothing Then
                        g_ExternalDataManager.InsertActivityForDataManagers(iID, ActivityType.MUSTER_ACTIVITY, musterAct, conn, trans)
                    End If
                End If


                ' Occupancy is updated only for a real user ID. The result of SaveUserOccupancy
                ' becomes the method's result.
                If iUserID > 0 Then
                    'Updating User Location 
                    sErr = ""
                    bRet = SaveUserOccupancy(New UserLastZoneData(musterAct), conn, trans, sErr)
                End If
            Else
                sErr = "SQL did not insert entry : " & sErr
                bRet = False
            End If

            ' Only a transaction opened here is committed. A caller's transaction stays open for
            ' the caller to commit or roll back.
            If bLocalTransaction Then
                If trans IsNot Nothing Then
                    trans.Commit()
                End If
            End If
        Catch ex As Exception
            ' Any exception marks failure and puts the last SQL text in sErr. A local transaction
            ' is rolled back, while a caller's transaction is left alone.
            bRet = False
            sErr = "Save Muster Activity : " & ex.Message() & " : " & sSql

            If bLocalTransaction Then
                If trans IsNot Nothing Then
                    trans.Rollback()
                End If
            End If

        Finally
            ' Cleanup runs on every path, including the duplicate early return, and touches only
            ' the connection and transaction this method created.
            If bLocalTransaction Then
                If conn IsNot Nothing Then
                    If trans IsNot Nothing Then
                        trans.Dispose()
                        trans = Nothing
                    End If

                    If conn.State() = ConnectionState.Open Then
                        conn.Close()
                    End If

                    conn.Dispose()
                    conn = Nothing
                End If
            End If
        End Try

        ' True is returned for a successful insert, a dropped duplicate, or an insert followed by
        ' a successful occupancy update.
        Return bRet
    End Function

#End Region

End Class
