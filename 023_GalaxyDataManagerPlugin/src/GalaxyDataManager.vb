' Keeps a local database (g_dbConn) in step with a remote access-control system reached through
' the shared cGalaxy client, which SetSettings builds from its Hashtable. UpdateTables and
' UpdatePartialTables run a fixed chain of pull steps; each step maps remote DataTable rows into
' model objects, raises update or removal events, and the chain stops at the first failing step.
' In master mode the same entry points first push local users, inactivations, badge deletions and
' badges through stored procedures. These pushes advance four timestamp watermarks that are saved
' back to m_htSettings. Pulled rows keep their remote change time as seconds since 1970 in
' external_data, and GetCurrentVersions reads that back to choose between incremental and full
' pulls.
Imports System.Drawing
Imports Ralvaria
Imports Ralvaria.Utilities
Imports Ralvaria.Forms

Public Class GalaxyDataManager
    Inherits DataManagerBase.cBaseDataManager

    Private Const DT_FORMAT As String = "M/dd/yyyy HH:mm:ss.fff"
    ''' <summary>
    ''' Stored procedures run on the remote side through cGalaxy.ExecuteStoredProcedure by the push
    ''' methods. The two create-or-update pushes read their result from the last parameter they add,
    ''' so that output parameter must stay at the end of the list.
    ''' </summary>
    Private Const _SP_CreateOrUpdateCard As String = "[dbo].[SP_RalvariaCREATEORUPDATECARD]"
    Private Const _SP_CreateOrUpdateCardHolder As String = "[dbo].[SP_RalvariaCREATEORUPDATECARDHOLDER]"
    Private Const _SP_Inactivate_CardHolder As String = "[dbo].[SP_RalvariaINACTIVATE_CARDHOLDER]"
    Private Const _SP_DELETE_Card As String = "[dbo].[SP_RalvariaDELETE_CARD]"

    ''' <summary>
    ''' Shared remote client. CreateGalaxyAPIObject creates or reconfigures it under
    ''' cGalaxyLockObject, and every sync and push method then uses it directly.
    ''' </summary>
    Private cGalaxy As GalaxyAPIInterface
    Private cGalaxyLockObject As New Object

    ''' <summary>
    ''' Connection details handed to GalaxyAPIInterface each time CreateGalaxyAPIObject runs.
    ''' Changing them has no effect on the client until SetSettings, API or GetStatus triggers that
    ''' call again.
    ''' </summary>
    Private _serverEndpoint As String = ""
    Private _serverConnectionString As String = ""
    Private _serverDomain As String = ""
    Private _serverPassword As String = ""
    Private _serverUsername As String = ""
    ''' <summary>
    ''' m_sReaderTypeIDs is passed unchanged to cGalaxy.GetReaders. m_iPicturesPerQuery is both the
    ''' page size for UpdatePictures and the threshold that keeps its paging loop going.
    ''' </summary>
    Private m_sReaderTypeIDs As String = ""
    Private m_iPicturesPerQuery As Integer = 25

    ''' <summary>
    ''' _IsMaster turns on the push phase. A master with _PullUsersBadgesIfMaster False also skips
    ''' pulling users, badges and pictures, and GetCurrentVersions leaves those keys out.
    ''' </summary>
    Private _IsMaster As Boolean = False
    Private _PullUsersBadgesIfMaster As Boolean = False
    ''' <summary>
    ''' _UserCommonIdField is a users column name spliced into every push query and selected as
    ''' common_id. _UDFAccessID and _FCToSend are also spliced raw into the badge push SQL, the
    ''' latter inside IN(...), so their text must be valid SQL in those positions.
    ''' </summary>
    Private _UserCommonIdField As String = ""
    Private _UDFAccessID As String = ""
    Private _FCToSend As String = ""
    ''' <summary>
    ''' Push watermarks. On partial runs each push method selects only rows changed after its
    ''' watermark, and it advances the watermark as rows succeed. The update entry points then copy
    ''' any changed values back to m_htSettings.
    ''' </summary>
    Private _dtLastPushedUser As DateTime
    Private _dtLastPushedBadge As DateTime
    Private _dtLastUserSetInactive As DateTime
    Private _dtLastDeletedBadge As DateTime
    Private m_sCompanyMapping As String = ""
    Private m_sCompanyReference As String = ""
    Private m_sLastXPEActivity As String = ""

    ''' <summary>
    ''' Epoch base the mappers subtract from a remote modification time to get the seconds stored in
    ''' external_data. A time one day after this base gives 86400.
    ''' </summary>
    Private dt1970 As New Date(1970, 1, 1, 0, 0, 0)

    Public Overrides Function GetDataManagerType() As DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE
        Return DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE.GALAXY
    End Function

    ''' <summary>
    ''' Each read re-runs CreateGalaxyAPIObject, so callers get the client configured with the
    ''' current connection fields.
    ''' </summary>
    Public ReadOnly Property API() As GalaxyAPIInterface
        Get
            CreateGalaxyAPIObject()
            Return cGalaxy
        End Get
    End Property

    ''' <summary>
    ''' Loads one local badge activity by obj.id, joined to its user, badge, zone, door and both
    ''' door readers, and forwards it through cGalaxy.SendActivity. The result is RESULT_SUCCESS
    ''' when the send reports True; RESULT_FAILED when the row is missing or has no badge external
    ''' id; RESULT_ERROR when mapping throws; -1 when the send throws or reports failure; and the
    ''' negated RESULT_ERROR when the query returns no row collection. sErr carries the reason in
    ''' each case.
    ''' </summary>
    Public Overrides Function AddActivity(ByVal obj As Models.ActivityData, sender As Object, ByRef sErr As String, Optional conn As Data.Common.DbConnection = Nothing, Optional trans As Data.Common.DbTransaction = Nothing) As Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT
        Dim bReturn As Boolean = False
        Dim ret As Models.modXPEModelDataTypes.ACTIVITY_RESULT = Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT.RESULT_ERROR
        ' SQL_LOCALTIME converts the activity timestamp before it is read. obj.id is concatenated
        ' into the WHERE clause, so it must be a numeric id.
        Dim strSQL As String = "SELECT users.external_id as EMPLOYEE_ID, badges.external_id as EXTERNAL_ID, " &
          g_dbConn.SQL_LOCALTIME("ba.timestamp") & " as timestamp, ba.entry_granted,  ba.zone_end_id as zone_entered, zones.zone_outside, " &
          " doors.zone_1_id as door_zone_1_id, doors.zone_2_id as door_zone_2_id, " &
          " ba.zone_start_id as ba_zone_start_id, ba.zone_end_id as ba_zone_end_id, " &
          " entry_reader.external_id as entry_reader_external_id, exit_reader.external_id as exit_reader_external_id " &
          " FROM badge_activities ba" &
          " LEFT JOIN users on users.id = ba.user_id " &
          " LEFT JOIN zones on zones.id = ba.zone_end_id " &
          " LEFT JOIN badges on badges.id = ba.badge_id " &
          " LEFT JOIN doors on doors.id = ba.door_id " &
          " LEFT JOIN readers entry_reader on doors.external_entry_reader_id = entry_reader.id " &
          " LEFT JOIN readers exit_reader on doors.external_exit_reader_id = exit_reader.id  " &
          " WHERE ba.id = " & obj.id

        Dim dr As Data.DataRowCollection = g_dbConn.GetDataRowsBySQL(strSQL, conn, trans, sErr)
        If (dr Is Nothing) Then
            Return 0 - Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT.RESULT_ERROR
        ElseIf (dr.Count <> 1) Then
            sErr = "Invalid activity data."
            Return Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT.RESULT_FAILED
        End If

        Try
            Dim sEmployeeNo As String = RemoveDMPrefix(Ralvaria.Utilities.modGeneral.NullToString(dr(0)("EMPLOYEE_ID"), ""))
            Dim sExternalId = NullToString(dr(0)("EXTERNAL_ID"), "")
            If sExternalId = "" Then
                sErr = "Empty external Id"
                Return Models.modXPEModelDataTypes.ACTIVITY_RESULT.RESULT_FAILED
            End If
            ' GalaxyMapBadge builds badge external ids as CARD_ID_EMPLOYEE_ID, so after
            ' RemoveDMPrefix the text before the first underscore is the remote card id. For
            ' example, 1234_77 yields 1234. A non-numeric prefix throws on the Integer conversion
            ' and ends in RESULT_ERROR.
            Dim iCardNumber As Integer = RemoveDMPrefix(sExternalId).Split("_")(0)
            Dim iReaderNumber As Integer = -1
            ' The door decides which reader is reported. If the activity ended in the door's
            ' zone_2, the entry reader's external id is sent; otherwise the exit reader's. With
            ' door zone_2 = 7 and end zone 7 the entry reader is used. A missing or non-numeric
            ' reader id becomes -1.
            If (NullToInteger(dr(0)("door_zone_2_id"), -1) = NullToInteger(dr(0)("ba_zone_end_id"), -1)) Then
                iReaderNumber = NullToInteger(RemoveDMPrefix(NullToString(dr(0)("entry_reader_external_id"), "")), -1)
            Else
                iReaderNumber = NullToInteger(RemoveDMPrefix(NullToString(dr(0)("exit_reader_external_id"), "")), -1)
            End If
            Dim bRecordGranted As Boolean = Ralvaria.Utilities.modGeneral.NullToBoolean(dr(0)("entry_granted"))
            Dim dtTime As DateTime = NullToDate(dr(0)("timestamp"))
            ' The raw timestamp text only feeds the log line below; dtTime is the value
            ' SendActivity receives.
            Dim sEventTime As String = NullToString(dr(0)("timestamp"), "")

            ' The starting RESULT_POINT_VISITED value is always replaced: entry_granted picks
            ' between granted-by-card and denied-by-card.
            Dim iTransactionCode As Integer = Models.modXPEModelDataTypes.ACTIVITY_RESULT.RESULT_POINT_VISITED
            If (bRecordGranted) Then
                iTransactionCode = Models.modXPEModelDataTypes.ACTIVITY_RESULT.RESULT_ACCESS_GRANTED_BY_CARD
            Else
                iTransactionCode = Models.modXPEModelDataTypes.ACTIVITY_RESULT.RESULT_ACCESS_DENIED_BY_CARD
            End If

            RaiseLoggedEvent($"Sending Galaxy Activity. {vbCrLf}EMPLOYEE_ID: {sEmployeeNo}{vbCrLf}CARD_ID: {iCardNumber}{vbCrLf}READER_ID: {iReaderNumber}{vbCrLf}TRANSACTION_CODE: {iTransactionCode}{vbCrLf}SEQUENCE_NUMBER: {obj.id}{vbCrLf}TIME: {sEventTime}", Logging.LOG_TYPE.VERBOSE)

            Try
                ' obj.id doubles as the sequence number, matching SEQUENCE_NUMBER in the log text
                ' above.
                bReturn = cGalaxy.SendActivity(sEmployeeNo, iCardNumber, iReaderNumber, dtTime, iTransactionCode, obj.id, sErr)
            Catch ex As Exception
                sErr = "Error Sending Galaxy Activity:" & ex.Message
                Return 0 - 1 'future development to score activity rejection return codes. 
            End Try

        Catch e As Exception
            sErr = "Error Adding Galaxy Activity:" & e.Message
            Return Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT.RESULT_ERROR
        End Try

        ' bReturn is True only when SendActivity finished and reported success. A False result
        ' keeps whatever message SendActivity put into sErr, which is then logged.
        If Not (bReturn) Then
            ret = 0 - 1
            RaiseLoggedEvent("Error Adding Activity:" & sErr, Logging.LOG_TYPE.ERROR)
        Else
            ret = Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT.RESULT_SUCCESS
            RaiseLoggedEvent("Result from SendActivity: " & sErr, Logging.LOG_TYPE.VERBOSE)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Checks connectivity by calling GetDBConnString on a freshly configured client. Its return
    ''' value is ignored, so success means only that the call did not throw; otherwise the exception
    ''' text goes into sErr.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Call CreateGalaxyAPIObject()
        Dim bReturn As Boolean = False
        Try
            cGalaxy.GetDBConnString()
            bReturn = True
        Catch e As Exception
            sErr = "Error Connecting to Galaxy Service: " & e.Message
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' cGalaxy is assigned only here. Methods that use the field directly depend on an earlier call
    ''' through SetSettings, API, GetStatus or this method.
    ''' </summary>
    Private Sub CreateGalaxyAPIObject()
        ' The lock stops two concurrent callers from both creating a client. After the first call
        ' the same instance is reused and only its connection details are replaced.
        SyncLock cGalaxyLockObject
            If cGalaxy Is Nothing Then
                cGalaxy = New GalaxyAPIInterface(_serverEndpoint, _serverUsername, _serverPassword, _serverDomain)
            Else
                cGalaxy.SetServiceConnectionDetails(_serverEndpoint, _serverUsername, _serverPassword, _serverDomain)
            End If
        End SyncLock
    End Sub

    Public ReadOnly Property ReaderTypeIDs() As String
        Get
            Return m_sReaderTypeIDs
        End Get
    End Property

    ''' <summary>
    ''' Copies options from ht into fields; a field stays as it was when its key is absent. The
    ''' client is then rebuilt so the new connection details apply at once. The first log line reads
    ''' _IsMaster before ht is applied, so it shows the previous setting.
    ''' </summary>
    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As Ralvaria.Utilities.cDb)
        RaiseLoggedEvent("Set Settings start" & IIf(_IsMaster, "- XPressEntry is Master", ""), Logging.LOG_TYPE.VERBOSE)
        MyBase.SetSettings(ht, dbConn)
        ' Hashtable values are Object and are converted implicitly to each field's type, so a
        ' value that does not convert throws here and stops the rest of the method.
        If ht.ContainsKey("is_master") Then _IsMaster = ht("is_master")
        If (ht.ContainsKey("pull_users_badges_if_master")) Then _PullUsersBadgesIfMaster = ht("pull_users_badges_if_master")

        ' A missing or empty common_id falls back to the users.id column, so the push queries
        ' always have a column to select as common_id.
        If Not (ht.ContainsKey("common_id")) Then
            _UserCommonIdField = "id"
        ElseIf (ht.ContainsKey("common_id") AndAlso ht("common_id") = "") Then
            _UserCommonIdField = "id"
        Else
            _UserCommonIdField = ht("common_id")
        End If
        ' Without udf_access_field the value becomes the text -1, so the badge push join then asks
        ' for users_udfs rows with udf_id = -1.
        If Not (ht.ContainsKey("udf_access_field")) Then
            _UDFAccessID = -1
        Else
            _UDFAccessID = ht("udf_access_field")
        End If
        If (ht.ContainsKey("fc_to_send")) Then _FCToSend = ht("fc_to_send")

        If ht.ContainsKey("service_endpoint") Then _serverEndpoint = ht("service_endpoint")
        If ht.ContainsKey("service_connection_string") Then _serverConnectionString = ht("service_connection_string")
        If ht.ContainsKey("server_domain") Then _serverDomain = ht("server_domain")
        If ht.ContainsKey("server_username") Then _serverUsername = ht("server_username")
        If ht.ContainsKey("server_password") Then _serverPassword = ht("server_password")

        ' Watermarks come back as the update entry points stored them. A missing key leaves the
        ' DateTime at its default minimum, so the first partial push selects every qualifying row.
        If ht.ContainsKey("last_push_users") Then _dtLastPushedUser = ht("last_push_users")
        If ht.ContainsKey("last_push_badges") Then _dtLastPushedBadge = ht("last_push_badges")
        If ht.ContainsKey("last_set_inactive") Then _dtLastUserSetInactive = ht("last_set_inactive")
        If ht.ContainsKey("last_deleted_badge") Then _dtLastDeletedBadge = ht("last_deleted_badge")

        If ht.ContainsKey("pictures_per_query") Then m_iPicturesPerQuery = ht("pictures_per_query")
        If ht.ContainsKey("reader_type_ids") Then m_sReaderTypeIDs = ht("reader_type_ids")
        ' Runs last so the client picks up the endpoint and credentials just read.
        CreateGalaxyAPIObject()
        RaiseLoggedEvent("Set Settings" & IIf(_IsMaster, "- XPressEntry is Master", ""), Logging.LOG_TYPE.VERBOSE)
    End Sub

    ''' <summary>
    ''' Opens the settings dialog on the shared settings table and database handle, and returns the
    ''' dialog's result unchanged.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As System.Windows.Forms.DialogResult
        Dim g As New frmGalaxyDataManager
        Return g.ShowGalaxyDataSetup(m_htSettings, g_dbConn)
    End Function

    ''' <summary>
    ''' Pulls cardholders changed since sLastUpdate, or all of them when it is empty, maps each row
    ''' with GalaxyMapUser and raises the list as updated users. Only a successful full pull asks
    ''' GetDeletedRecords for missing users, and those are raised as removed users and removed
    ''' pictures. The return value reflects only the fetch; mapping errors are just logged.
    ''' </summary>
    Private Function UpdateUsers(Optional sLastUpdate As String = "") As Boolean
        Dim newList As New List(Of Models.BaseData)
        Dim dtGData As DataTable = Nothing
        Dim sErr As String = ""
        Dim bSuccess As Boolean = False

        Try
            dtGData = cGalaxy.GetCardholders(sLastUpdate, -1, sErr)
            bSuccess = (dtGData IsNot Nothing)
        Catch ex As Exception
            bSuccess = False
            sErr = ex.Message
        End Try

        If Not bSuccess Then
            RaiseLoggedEvent("Failed to get users " & vbCrLf & sErr, Logging.LOG_TYPE.WARNING)
        Else
            Try
                For Each r As DataRow In dtGData.Rows
                    Dim user As Models.UserData = GalaxyMapUser(r)
                    If user IsNot Nothing Then
                        newList.Add(user)
                    End If
                Next

                ' The row count and any text the fetch left in sErr are logged at WARNING level
                ' even on success.
                RaiseLoggedEvent(dtGData.Rows.Count & " Cardholders Downloaded " & vbCrLf & sErr, Logging.LOG_TYPE.WARNING)
            Catch ex As Exception
                RaiseLoggedEvent("Error downloading Cardholders " & vbCrLf & ex.Message, Logging.LOG_TYPE.ERROR)
            End Try
        End If

        ' Deletions are looked for only on a full pull (empty sLastUpdate) after a successful
        ' fetch, because an incremental list holds only the changed rows.
        If bSuccess AndAlso sLastUpdate = "" Then
            Dim deleted As List(Of Models.BaseData) = GetDeletedRecords("users", newList, True, Nothing)
            If deleted.Count > 0 Then
                RaiseUsersRemoved(deleted)
                RaisePicturesRemoved(deleted)
            End If
        End If

        If newList.Count > 0 Then
            RaiseUsersUpdated(newList, Nothing)
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Follows the same flow as UpdateUsers for cards. GalaxyMapBadge needs an open local
    ''' connection to find each card's user, so one connection is opened for the whole loop and
    ''' released in Finally.
    ''' </summary>
    Private Function UpdateBadges(Optional sLastUpdate As String = "") As Boolean
        Dim newList As New List(Of Models.BaseData)
        Dim dtGData As DataTable = Nothing
        Dim sErr As String = ""
        Dim bSuccess As Boolean = False

        Try
            dtGData = cGalaxy.GetCards(sLastUpdate, -1, sErr)
            bSuccess = (dtGData IsNot Nothing)
        Catch ex As Exception
            sErr = ex.Message
            bSuccess = False
        End Try

        If Not bSuccess Then
            RaiseLoggedEvent("Failed to get badges " & vbCrLf & sErr, Logging.LOG_TYPE.WARNING)
        Else
            Dim conn As Data.Common.DbConnection = Nothing
            Try
                conn = g_dbConn.CreateDbConnection("")
                conn.Open()

                For Each r As DataRow In dtGData.Rows
                    Dim badge As Models.BadgeData = GalaxyMapBadge(r, conn)
                    If badge IsNot Nothing Then
                        newList.Add(badge)
                    End If
                Next
                RaiseLoggedEvent(dtGData.Rows.Count & " Cards Downloaded " & vbCrLf & sErr, Logging.LOG_TYPE.WARNING)
            Catch ex As Exception
                RaiseLoggedEvent("Error downloading Cards " & vbCrLf & ex.Message, Logging.LOG_TYPE.ERROR)
            Finally
                If (conn IsNot Nothing) Then
                    If (conn.State = ConnectionState.Open) Then conn.Close()
                    conn.Dispose()
                End If
            End Try
        End If

        If bSuccess AndAlso sLastUpdate = "" Then
            Dim deleted As List(Of Models.BaseData) = GetDeletedRecords("badges", newList, True, Nothing)
            If deleted.Count > 0 Then
                RaiseBadgesRemoved(deleted)
            End If
        End If


        If newList.Count > 0 Then
            RaiseBadgesUpdated(newList)
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Pulls every access group. sLastUpdate is not sent to GetAccessGroups; it only decides
    ''' whether deletions are checked.
    ''' </summary>
    Private Function UpdateGroups(Optional sLastUpdate As String = "") As Boolean
        Dim newList As New List(Of Models.BaseData)
        Dim dtGData As DataTable = Nothing
        Dim sErr As String = ""
        Dim bSuccess As Boolean = False

        Try
            dtGData = cGalaxy.GetAccessGroups(sErr)
            bSuccess = (dtGData IsNot Nothing)
        Catch ex As Exception
            sErr = ex.Message
            bSuccess = False
        End Try

        If Not bSuccess Then
            RaiseLoggedEvent("Failed to get groups " & vbCrLf & sErr, Logging.LOG_TYPE.WARNING)
        Else
            Try
                For Each r As DataRow In dtGData.Rows
                    Dim group As Models.GroupData = GalaxyMapGroup(r)
                    If group IsNot Nothing Then
                        newList.Add(group)
                    End If
                Next
                RaiseLoggedEvent(dtGData.Rows.Count & " Groups Downloaded " & vbCrLf & sErr, Logging.LOG_TYPE.WARNING)
            Catch ex As Exception
                RaiseLoggedEvent("Error downloading Groups " & vbCrLf & ex.Message, Logging.LOG_TYPE.ERROR)
            End Try
        End If

        If bSuccess AndAlso sLastUpdate = "" Then
            Dim deleted As List(Of Models.BaseData) = GetDeletedRecords("groups", newList, True, Nothing)
            If deleted.Count > 0 Then
                RaiseGroupsRemoved(deleted)
            End If
        End If


        If newList.Count > 0 Then
            RaiseGroupsUpdated(newList)
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Works like UpdateGroups for areas. GetAreas takes no change filter, and each row becomes a
    ''' zone keyed LOOP_ID:AREA_NUMBER.
    ''' </summary>
    Private Function UpdateZones(Optional sLastUpdate As String = "") As Boolean
        Dim newList As New List(Of Models.BaseData)
        Dim dtGData As DataTable = Nothing
        Dim sErr As String = ""
        Dim bSuccess As Boolean = False

        Try
            dtGData = cGalaxy.GetAreas(sErr)
            bSuccess = (dtGData IsNot Nothing)
        Catch ex As Exception
            sErr = ex.Message
            bSuccess = False
        End Try

        If Not bSuccess Then
            RaiseLoggedEvent("Failed to get zones " & vbCrLf & sErr, Logging.LOG_TYPE.WARNING)
        Else
            Try
                For Each r As DataRow In dtGData.Rows
                    Dim zone As Models.ZoneData = GalaxyMapZone(r)
                    If zone IsNot Nothing Then
                        newList.Add(zone)
                    End If
                Next

                RaiseLoggedEvent(dtGData.Rows.Count & " Zones Downloaded " & vbCrLf & sErr, Logging.LOG_TYPE.WARNING)
            Catch ex As Exception
                RaiseLoggedEvent("Error downloading Zones " & vbCrLf & ex.Message, Logging.LOG_TYPE.ERROR)
            End Try
        End If

        If bSuccess AndAlso sLastUpdate = "" Then
            Dim deleted As List(Of Models.BaseData) = GetDeletedRecords("zones", newList, True, Nothing)
            If deleted.Count > 0 Then
                RaiseZonesRemoved(deleted)
            End If
        End If


        If newList.Count > 0 Then
            RaiseZonesUpdated(newList)
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Pulls schedules and raises them as time zones before building intervals, because
    ''' GalaxyMapTimeZoneInterval looks up each interval's local timezone id by external id on the
    ''' open connection. Timezone removals are checked inside the Try, while interval removals run
    ''' afterwards on the collected list; both happen only on a full pull.
    ''' </summary>
    Private Function UpdateTimeZones(Optional sLastUpdate As String = "") As Boolean
        Dim newTimezones As New List(Of Models.BaseData)
        Dim newTimezoneInterval As New List(Of Models.BaseData)
        Dim dtGData As DataTable = Nothing
        Dim sErr As String = ""
        Dim bSuccess As Boolean = False
        'Get Galaxy data
        Try
            dtGData = cGalaxy.GetTimeZones(sErr)
            bSuccess = (dtGData IsNot Nothing)
        Catch ex As Exception
            sErr = ex.Message
            bSuccess = False
        End Try

        'Raise Error Event
        If Not bSuccess Then
            RaiseLoggedEvent("Failed to get Time Zones " & vbCrLf & sErr, Logging.LOG_TYPE.WARNING)
        Else
            Dim conn As Data.Common.DbConnection = Nothing
            Try
                conn = g_dbConn.CreateDbConnection("")
                conn.Open()
                'Process Timezones
                For Each r As DataRow In dtGData.Rows
                    Dim timezone As Models.TimezoneData = GalaxyMapTimeZone(r)
                    If timezone IsNot Nothing Then
                        newTimezones.Add(timezone)
                    End If
                Next

                'Add or update timezones
                If bSuccess AndAlso sLastUpdate = "" Then
                    Dim deleted As List(Of Models.BaseData) = GetDeletedRecords("timezones", newTimezones, True, Nothing)
                    If deleted.Count > 0 Then
                        RaiseTimezonesRemoved(deleted)
                    End If
                End If

                If newTimezones.Count > 0 Then
                    RaiseTimezonesUpdated(newTimezones)
                End If

                'Process Time Zone Intervals and update.
                For Each r As DataRow In dtGData.Rows
                    Dim lstZoneIntervals As List(Of Models.TimezoneIntervalData) = GalaxyMapTimeZoneInterval(r, conn)
                    If lstZoneIntervals IsNot Nothing AndAlso lstZoneIntervals.Count > 0 Then
                        newTimezoneInterval.AddRange(lstZoneIntervals)
                    End If
                Next

                RaiseLoggedEvent(dtGData.Rows.Count & " Time Zones Downloaded " & vbCrLf & sErr, Logging.LOG_TYPE.WARNING)
            Catch ex As Exception
                RaiseLoggedEvent("Error downloading Time Zones " & vbCrLf & ex.Message, Logging.LOG_TYPE.ERROR)
            Finally
                If (conn IsNot Nothing) Then
                    If (conn.State <> ConnectionState.Open) Then conn.Close()
                    conn.Dispose()
                    conn = Nothing
                End If
            End Try
        End If

        'Add or update time zone intervals
        If bSuccess AndAlso sLastUpdate = "" Then
            Dim deleted As List(Of Models.BaseData) = GetDeletedRecords("timezone_intervals", newTimezoneInterval, True, Nothing)
            If deleted.Count > 0 Then
                RaiseTimezoneIntervalsRemoved(deleted)
            End If
        End If


        If newTimezoneInterval.Count > 0 Then
            RaiseTimezoneIntervalsUpdated(newTimezoneInterval)
        End If
        Return bSuccess
    End Function


    ''' <summary>
    ''' Pulls readers filtered by m_sReaderTypeIDs; each becomes a ReaderData holding only the
    ''' remote id and name.
    ''' </summary>
    Private Function UpdateReaders(Optional sLastUpdate As String = "") As Boolean
        Dim newList As New List(Of Models.BaseData)
        Dim dtGData As DataTable = Nothing
        Dim sErr As String = ""
        Dim bSuccess As Boolean = False
        Try
            dtGData = cGalaxy.GetReaders(m_sReaderTypeIDs, sErr)
            bSuccess = (dtGData IsNot Nothing)
        Catch ex As Exception
            sErr = ex.Message
            bSuccess = False
        End Try

        If Not bSuccess Then
            RaiseLoggedEvent("Failed to get Readers " & vbCrLf & sErr, Logging.LOG_TYPE.WARNING)
        Else
            Try
                If dtGData.Rows.Count > 0 Then
                    g_dbConn.ExecuteScalarQuery("SELECT id from reader_profiles where deleted_at is null and name='Default'", "", Nothing, Nothing, "")
                End If

                For Each r As DataRow In dtGData.Rows
                    Dim reader As Models.ReaderData = GalaxyMapReader(r)
                    If reader IsNot Nothing Then
                        newList.Add(reader)
                    End If
                Next
                RaiseLoggedEvent(dtGData.Rows.Count & " Readers Downloaded " & vbCrLf & sErr, Logging.LOG_TYPE.WARNING)
            Catch ex As Exception
                RaiseLoggedEvent("Error downloading Readers " & vbCrLf & ex.Message, Logging.LOG_TYPE.ERROR)
            End Try
        End If

        If bSuccess AndAlso sLastUpdate = "" Then
            Dim deleted As List(Of Models.BaseData) = GetDeletedRecords("readers", newList, True, Nothing)
            If deleted.Count > 0 Then
                RaiseReadersRemoved(deleted)
            End If
        End If


        If newList.Count > 0 Then
            RaiseReadersUpdated(newList)
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Pulls every group-reader link (an empty filter is always passed) and maps each through
    ''' GalaxyMapGroupReader, which drops links whose group or reader has no local row. trans stays
    ''' Nothing, so lookups run outside a transaction. bSuccess turns True only after the whole
    ''' loop, so a throw while mapping skips the deletion check, but the links mapped so far are
    ''' still raised.
    ''' </summary>
    Private Function UpdateGroupsReaders(Optional sLastUpdate As String = "") As Boolean
        Dim newList As New List(Of Models.BaseData)
        Dim conn As Data.Common.DbConnection = Nothing
        Dim trans As Data.Common.DbTransaction = Nothing
        Dim sErr As String = ""
        Dim bSuccess As Boolean = False
        Try
            Dim dtGDataAccessReaders As DataTable = cGalaxy.GetAccessGroupsReaders("", sErr)

            If (dtGDataAccessReaders Is Nothing) Then
                RaiseLoggedEvent("Error Getting GetReadersAccessGroups: " & sErr, Logging.LOG_TYPE.ERROR)
            Else
                conn = g_dbConn.CreateDbConnection("")
                conn.Open()

                For Each drTable1 As DataRow In dtGDataAccessReaders.Rows
                    Dim groupreader As Models.GroupReaderData = GalaxyMapGroupReader(drTable1, conn, trans)
                    If groupreader IsNot Nothing Then
                        newList.Add(groupreader)
                    End If
                Next
                bSuccess = True
            End If
        Catch e As Exception
            RaiseLoggedEvent("UpdateGroupsReaders Exception: " & modGeneral.GetExceptionText(e, 25), Logging.LOG_TYPE.ERROR)
            bSuccess = False
        Finally
            If (conn IsNot Nothing) Then
                If (conn.State = ConnectionState.Open) Then conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        If bSuccess AndAlso (sLastUpdate = "") Then
            Dim deleted As List(Of Models.BaseData) = GetDeletedRecords("groups_readers", newList, True, Nothing)
            If deleted.Count > 0 Then
                RaiseGroupsReadersRemoved(deleted)
            End If
        End If

        If newList.Count > 0 Then
            RaiseGroupsReadersUpdated(newList)
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Unlike the other link pulls, this one passes sLastUpdate to the remote query, so partial
    ''' runs fetch only changed memberships. Links whose group or user cannot be resolved locally
    ''' are dropped by GalaxyMapGroupUser.
    ''' </summary>
    Private Function UpdateGroupsUsers(Optional sLastUpdate As String = "") As Boolean
        Dim newList As New List(Of Models.BaseData)
        Dim conn As Data.Common.DbConnection = Nothing
        Dim trans As Data.Common.DbTransaction = Nothing
        Dim sErr As String = ""
        Dim bSuccess As Boolean = False
        Try
            Dim dtGDataCardHolderGroups As DataTable = cGalaxy.GetCardholderAccessGroups(sLastUpdate, -1, sErr)

            If (dtGDataCardHolderGroups Is Nothing) Then
                RaiseLoggedEvent("Error Getting EmployeeAccessGroups: " & sErr, Logging.LOG_TYPE.ERROR)
            Else
                conn = g_dbConn.CreateDbConnection("")
                conn.Open()

                For Each drTable1 As DataRow In dtGDataCardHolderGroups.Rows
                    Dim groupUser As Models.GroupUserData = GalaxyMapGroupUser(drTable1, conn, trans)
                    If groupUser IsNot Nothing Then
                        newList.Add(groupUser)
                    End If
                Next
                bSuccess = True
            End If
        Catch e As Exception
            RaiseLoggedEvent("UpdateGroupsUsers Exception: " & modGeneral.GetExceptionText(e, 25), Logging.LOG_TYPE.ERROR)
            bSuccess = False
        Finally
            If (conn IsNot Nothing) Then
                If (conn.State = ConnectionState.Open) Then conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        If bSuccess AndAlso (sLastUpdate = "") Then
            Dim deleted As List(Of Models.BaseData) = GetDeletedRecords("groups_users", newList, True, Nothing)
            If deleted.Count > 0 Then
                RaiseGroupsUsersRemoved(deleted)
            End If
        End If

        If newList.Count > 0 Then
            RaiseGroupsUsersUpdated(newList)
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Pulls all group-area links and maps each through GalaxyMapGroupZone, dropping those whose
    ''' group or zone is not stored locally. Error handling and the deletion check follow
    ''' UpdateGroupsReaders.
    ''' </summary>
    Private Function UpdateGroupsZones(Optional sLastUpdate As String = "") As Boolean
        Dim newList As New List(Of Models.BaseData)
        Dim conn As Data.Common.DbConnection = Nothing
        Dim trans As Data.Common.DbTransaction = Nothing
        Dim sErr As String = ""
        Dim bSuccess As Boolean = False
        Try
            Dim dtGData As DataTable = cGalaxy.GetAccessGroupsAreas(sErr)

            If (dtGData Is Nothing) Then
                RaiseLoggedEvent("Error Getting EmployeeAccessGroups: " & sErr, Logging.LOG_TYPE.ERROR)
            Else
                conn = g_dbConn.CreateDbConnection("")
                conn.Open()

                For Each r As DataRow In dtGData.Rows
                    Dim groupZone As Models.GroupZoneData = GalaxyMapGroupZone(r, conn, trans)
                    If groupZone IsNot Nothing Then
                        newList.Add(groupZone)
                    End If
                Next
                bSuccess = True
            End If
        Catch e As Exception
            RaiseLoggedEvent("UpdateGroupsZones Exception: " & modGeneral.GetExceptionText(e, 25), Logging.LOG_TYPE.ERROR)
            bSuccess = False
        Finally
            If (conn IsNot Nothing) Then
                If (conn.State = ConnectionState.Open) Then conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        If bSuccess AndAlso (sLastUpdate = "") Then
            Dim deleted As List(Of Models.BaseData) = GetDeletedRecords("groups_zones", newList, True, Nothing)
            If deleted.Count > 0 Then
                RaiseGroupsZonesRemoved(deleted)
            End If
        End If

        If newList.Count > 0 Then
            RaiseGroupsZonesUpdated(newList)
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Fetches each cardholder's last access and raises only the users whose remote access time is
    ''' newer than their stored current_zone_timestamp (see GalaxyMapUserLastZone). Both update
    ''' entry points call it when m_bActivitiesFromDM is set, in master mode too.
    ''' </summary>
    Public Overrides Function UpdateOccupancy(sender As Object) As Boolean
        Dim newList As New List(Of Models.BaseData)
        Dim dtGData As DataTable = Nothing
        Dim sErr As String = ""
        Dim bReturn As Boolean = False

        Try
            dtGData = cGalaxy.GetCardholderLastAccess("", -1, sErr)
            RaiseLoggedEvent(dtGData.Rows.Count & " CardholderLastAccess Downloaded " & vbCrLf & sErr, Logging.LOG_TYPE.VERBOSE)

            ' bReturn stays False when the fetch throws, so the error branch below logs the
            ' exception text.
            bReturn = (dtGData IsNot Nothing)
        Catch ex As Exception
            sErr = ex.Message
        End Try

        If Not bReturn Then

            RaiseLoggedEvent("Failed to get CardholderLastAccess " & vbCrLf & sErr, Logging.LOG_TYPE.ERROR)
        Else
            Dim conn As Data.Common.DbConnection = Nothing
            Dim trans As Data.Common.DbTransaction = Nothing
            Try
                conn = g_dbConn.CreateDbConnection("")
                conn.Open()

                For Each r As DataRow In dtGData.Rows
                    Dim zoneData As Models.UserLastZoneData = GalaxyMapUserLastZone(r, conn, trans)
                    If zoneData IsNot Nothing Then
                        newList.Add(zoneData)
                    End If
                Next
                bReturn = True
            Catch ex As Exception
                RaiseLoggedEvent("Error downloading CardholderLastAccess " & vbCrLf & ex.Message, Logging.LOG_TYPE.ERROR)
            Finally
                conn.Close()
                conn.Dispose()
                conn = Nothing
            End Try
        End If

        If newList.Count > 0 Then
            RaiseUsersLastZoneUpdated(newList, False)
        End If

        Return bReturn

    End Function

    ''' <summary>
    ''' Downloads cardholder images page by page, starting at row 1, raising each page as pictures.
    ''' Afterwards, on a full pull, it checks for pictures no longer present. GetTotalPictures only
    ''' feeds the progress log.
    ''' </summary>
    Private Function UpdatePictures(Optional sLastUpdate As String = "") As Boolean
        Dim newPicturesUserIds As New List(Of Models.BaseData)
        Dim sErr As String = ""
        Dim bSuccess As Boolean = False
        Dim iStartingRow As Integer = 1
        Dim iCurrentPictureCount As Integer = m_iPicturesPerQuery
        Dim iPicturesPerQuery As Integer = m_iPicturesPerQuery
        Dim iTotalPictures As Integer = 0
        Dim iDownloadedPictures As Integer = 0

        Try
            iTotalPictures = cGalaxy.GetTotalPictures(sLastUpdate, sErr)
            ' The loop continues while the last page was full. With 25 per page and 60 pictures
            ' the pages hold 25, 25 and 10, and the short page ends it. With exactly 50 pictures a
            ' third, empty request is made before stopping.
            While iCurrentPictureCount >= iPicturesPerQuery
                Dim newList As New List(Of Models.BaseData)
                iCurrentPictureCount = 0
                Dim dtGData As DataTable = cGalaxy.GetCardholderImages(sLastUpdate, iPicturesPerQuery, iStartingRow, sErr)
                If dtGData Is Nothing Then
                    RaiseLoggedEvent("Error Getting Pictures: " & sErr, Logging.LOG_TYPE.ERROR)
                    bSuccess = False
                    Exit While
                Else
                    iCurrentPictureCount = dtGData.Rows.Count
                    iDownloadedPictures += iCurrentPictureCount
                    iStartingRow += iCurrentPictureCount
                End If
                For Each r As DataRow In dtGData.Rows
                    Dim pic As Models.PictureData = GalaxyMapPicture(r)
                    If pic IsNot Nothing Then
                        ' A slim BaseData copy of each picture's keys is collected across all
                        ' pages, so the deletion check after the loop sees every picture and not
                        ' just the last page.
                        Dim user As New Models.BaseData
                        user.id = pic.id
                        user.external_id = pic.external_id
                        user.external_data = pic.external_data
                        user.deleted_at = pic.deleted_at
                        newList.Add(pic)
                        newPicturesUserIds.Add(user)
                    End If
                Next

                If newList.Count > 0 Then
                    RaiseLoggedEvent("Downloaded " & iDownloadedPictures & "/" & iTotalPictures & " pictures.", Logging.LOG_TYPE.VERBOSE)
                    ' Each page is raised as soon as it is mapped, so pictures from earlier pages
                    ' stay raised even if a later page fails.
                    RaisePicturesUpdated(newList)
                End If

                bSuccess = True
            End While
        Catch e As Exception
            RaiseLoggedEvent("UpdatePictures Exception: " & modGeneral.GetExceptionText(e, 25), Logging.LOG_TYPE.ERROR)
            bSuccess = False
        End Try

        If bSuccess AndAlso sLastUpdate = "" Then
            ' The third argument is False here, unlike every other deletion check in this class.
            Dim deleted As List(Of Models.BaseData) = GetDeletedRecords("pictures", newPicturesUserIds, False, Nothing)
            If deleted.Count > 0 Then
                RaisePicturesRemoved(deleted)
            End If
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Incremental update. GetCurrentVersions gives, per list, the newest remote change time
    ''' already stored locally, and each pull step receives that text as sLastUpdate. A table with
    ''' no stored rows yields an empty string, so that step does a full pull with a deletion check.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
        Dim dtVersions As Hashtable

        dtVersions = GetCurrentVersions()
        RaiseLoggedEvent("Partial Table Update Begin:  " & Now.ToLongTimeString, Logging.LOG_TYPE.WARNING)

        Dim sGVers As String = ""
        For Each key As Object In dtVersions.Keys
            ' Keys are LISTS values stored by GetCurrentVersions. They are cast back to the enum
            ' only so the version log can print names.
            Dim table As DataManagerBase.modDataManagerEnums.LISTS = CInt(key)
            sGVers &= table.ToString & " : " & dtVersions(table) & vbCrLf
        Next
        RaiseLoggedEvent("Local Versions:  " & Now.ToLongTimeString & vbCrLf & sGVers, Logging.LOG_TYPE.VERBOSE)

        Dim bSuccess As Boolean = True
        ' If XPE is master then push changes up to galaxy
        If _IsMaster Then
            RaiseLoggedEvent("XPE is Master.  Updated Galaxy Users", Logging.LOG_TYPE.VERBOSE)
            ' The watermarks are copied before pushing. Only a run that moved at least one of them
            ' writes all four back to m_htSettings and raises the table-state events.
            Dim tempdtLastUserSetInactive As DateTime = _dtLastUserSetInactive
            Dim tempdtLastPushedUser As DateTime = _dtLastPushedUser
            Dim tempdtLastPushedBadge As DateTime = _dtLastPushedBadge
            Dim tempdtLastDeletedBadge As DateTime = _dtLastDeletedBadge
            'Update master data.

            If (bSuccess) Then bSuccess = PushUpdatedUsersToGalaxy(True)

            ' Each push runs only if the previous one succeeded. Here the order is users,
            ' inactivations, badge deletions, then badge updates; UpdateTables pushes
            ' inactivations last instead.
            If (bSuccess) Then bSuccess = InActivateCardholderInGalaxy(True)

            If (bSuccess) Then bSuccess = DeleteBadgesInGalaxy(True)

            If (bSuccess) Then bSuccess = PushUpdatedBadgesToGalaxy(True)


            If (tempdtLastUserSetInactive <> _dtLastUserSetInactive) Or (tempdtLastPushedUser <> _dtLastPushedUser) Or (tempdtLastPushedBadge <> _dtLastPushedBadge) Or (tempdtLastDeletedBadge <> _dtLastDeletedBadge) Then
                m_htSettings("last_push_users") = _dtLastPushedUser
                RaiseTableStateChangedFromDataManager("last_push_users", _dtLastPushedUser)
                m_htSettings("last_push_badges") = _dtLastPushedBadge
                RaiseTableStateChangedFromDataManager("last_push_badges", _dtLastPushedBadge)
                m_htSettings("last_set_inactive") = _dtLastUserSetInactive
                RaiseTableStateChangedFromDataManager("last_set_inactive", _dtLastUserSetInactive)
                m_htSettings("last_deleted_badge") = _dtLastDeletedBadge
                RaiseTableStateChangedFromDataManager("last_deleted_badge", _dtLastDeletedBadge)

            End If
        End If

        ' bMasterSkipBadges is True when users, badges and pictures are to be pulled: always for a
        ' non-master, and for a master only when pull_users_badges_if_master is set. It uses the
        ' same test as bGetBadges in GetCurrentVersions, so the USERS and BADGES keys read below
        ' exist whenever these steps run.
        Dim bMasterSkipBadges As Boolean = True
        If _IsMaster And Not _PullUsersBadgesIfMaster Then
            bMasterSkipBadges = False
        End If

        'If XPE is master but this property is enabled then pull in Galaxy data
        If (bMasterSkipBadges) Then
            If bSuccess Then bSuccess = UpdateUsers(dtVersions(DataManagerBase.modDataManagerEnums.LISTS.USERS))
            If bSuccess Then bSuccess = UpdateBadges(dtVersions(DataManagerBase.modDataManagerEnums.LISTS.BADGES))
        End If

        ' Groups, zones, time zones and readers come before the link steps because the link
        ' mappers resolve local ids of those rows by external id. Once a step returns False, every
        ' later step is skipped and False is returned.
        If bSuccess Then bSuccess = UpdateGroups(dtVersions(DataManagerBase.modDataManagerEnums.LISTS.GROUPS))
        If bSuccess Then bSuccess = UpdateZones(dtVersions(DataManagerBase.modDataManagerEnums.LISTS.ZONES))
        If bSuccess Then bSuccess = UpdateTimeZones(dtVersions(DataManagerBase.modDataManagerEnums.LISTS.TIMEZONES))
        If bSuccess Then bSuccess = UpdateReaders(dtVersions(DataManagerBase.modDataManagerEnums.LISTS.READERS))

        If bSuccess Then bSuccess = UpdateGroupsReaders(dtVersions(DataManagerBase.modDataManagerEnums.LISTS.GROUPS_READERS))

        If bSuccess Then bSuccess = UpdateGroupsUsers(dtVersions(DataManagerBase.modDataManagerEnums.LISTS.GROUPS_USERS))
        If bSuccess Then bSuccess = UpdateGroupsZones(dtVersions(DataManagerBase.modDataManagerEnums.LISTS.GROUPS_ZONES))

        If (m_bActivitiesFromDM) Then
            'should always update the last zone even if XPE is in master mode. This is a read-only value 
            If (bSuccess) Then bSuccess = UpdateOccupancy(sender)
        End If

        If (bMasterSkipBadges) Then
            If bSuccess Then bSuccess = UpdatePictures(dtVersions(DataManagerBase.modDataManagerEnums.LISTS.PICTURES))
        End If


        RaiseLoggedEvent("Partial Table Update Finish:  " & Now.ToLongTimeString, Logging.LOG_TYPE.WARNING)

        Return bSuccess
    End Function
    'links all tables
    Public Overrides Function UpdateTables(sender As Object) As Boolean
        RaiseLoggedEvent("Full Table Update Begin:  " & Now.ToLongTimeString, Logging.LOG_TYPE.WARNING)
        Dim bSuccess As Boolean = True
        ' If XPE is master then push changes up to galaxy
        If _IsMaster Then
            RaiseLoggedEvent("XPE is Master.  Updated Galaxy Users", Logging.LOG_TYPE.VERBOSE)
            Dim tempdtLastUserSetInactive As DateTime = _dtLastUserSetInactive
            Dim tempdtLastPushedUser As DateTime = _dtLastPushedUser
            Dim tempdtLastPushedBadge As DateTime = _dtLastPushedBadge
            Dim tempdtLastDeletedBadge As DateTime = _dtLastDeletedBadge

            'Update master data.
            If (bSuccess) Then bSuccess = PushUpdatedUsersToGalaxy(False)
            If (bSuccess) Then bSuccess = DeleteBadgesInGalaxy(False)
            If (bSuccess) Then bSuccess = PushUpdatedBadgesToGalaxy(False)
            If (bSuccess) Then bSuccess = InActivateCardholderInGalaxy(False)

            If (tempdtLastUserSetInactive <> _dtLastUserSetInactive) Or (tempdtLastPushedUser <> _dtLastPushedUser) Or (tempdtLastPushedBadge <> _dtLastPushedBadge) Or (tempdtLastDeletedBadge <> _dtLastDeletedBadge) Then
                m_htSettings("last_push_users") = _dtLastPushedUser
                RaiseTableStateChangedFromDataManager("last_push_users", _dtLastPushedUser)
                m_htSettings("last_push_badges") = _dtLastPushedBadge
                RaiseTableStateChangedFromDataManager("last_push_badges", _dtLastPushedBadge)
                m_htSettings("last_set_inactive") = _dtLastUserSetInactive
                RaiseTableStateChangedFromDataManager("last_set_inactive", _dtLastUserSetInactive)
                m_htSettings("last_deleted_badge") = _dtLastDeletedBadge
                RaiseTableStateChangedFromDataManager("last_deleted_badge", _dtLastDeletedBadge)
            End If
        End If

        Dim bMasterSkipBadges As Boolean = True
        If _IsMaster And Not _PullUsersBadgesIfMaster Then
            bMasterSkipBadges = False
        End If

        'If XPE is master but this property is enabled then pull in Galaxy data
        If (bMasterSkipBadges) Then
            If bSuccess Then bSuccess = UpdateUsers()
            If bSuccess Then bSuccess = UpdateBadges()
        End If

        If bSuccess Then bSuccess = UpdateGroups()
        If bSuccess Then bSuccess = UpdateZones()
        If bSuccess Then bSuccess = UpdateTimeZones()
        If bSuccess Then bSuccess = UpdateReaders()

        If bSuccess Then bSuccess = UpdateGroupsReaders()
        If bSuccess Then bSuccess = UpdateGroupsUsers()
        If bSuccess Then bSuccess = UpdateGroupsZones()

        If (m_bActivitiesFromDM) Then
            If bSuccess Then bSuccess = UpdateOccupancy(sender)
        End If

        If (bMasterSkipBadges) Then
            If bSuccess Then bSuccess = UpdatePictures()
        End If

        RaiseLoggedEvent("Full Table Update Finish:  " & Now.ToLongTimeString, Logging.LOG_TYPE.WARNING)

        Return bSuccess
    End Function

    ''' <summary>
    ''' Sends local users one row at a time, oldest updated_at first, to the create-or-update
    ''' cardholder procedure, then writes the returned remote id into users.external_id. The first
    ''' failure stops the loop; since _dtLastPushedUser only advances past successful rows, a later
    ''' partial run starts again at the failed row. The function has no declared return type, so the
    ''' Boolean comes back as Object.
    ''' </summary>
    Public Function PushUpdatedUsersToGalaxy(bPartial As Boolean)
        RaiseLoggedEvent("Updating Users in Galaxy", Logging.LOG_TYPE.WARNING)
        Dim bSuccess As Boolean = True
        Dim sError As String = ""

        ' FFFFFFF keeps up to seven fractional-second digits with trailing zeros trimmed, so the
        ' comparison with updated_at keeps sub-second precision.
        Dim s_dtLastPushedUser As String = Format(_dtLastPushedUser, "yyyy-MM-dd HH:mm:ss.FFFFFFF")
        Dim sSQL As String = ""
        If (bPartial) Then
            ' The LEFT JOIN on badges repeats a user once per badge, so a user with two badges is
            ' sent twice in one run.
            sSQL = "SELECT users.id, users.external_id, users.first_name, users.last_name, " &
             "users.mi, p.picture, users.updated_at, users." & _UserCommonIdField & " as common_id FROM users LEFT JOIN badges b ON b.user_id = users.id " &
             "LEFT JOIN pictures p ON p.id = users.picture_id WHERE users.updated_at > '" & s_dtLastPushedUser & "' AND " &
             "users.deleted_at IS NULL ORDER BY users.updated_at asc "
        Else
            sSQL = "SELECT users.id, users.external_id, users.first_name, users.last_name, " &
             "users.mi, p.picture, users.updated_at, users." & _UserCommonIdField & " as common_id FROM users LEFT JOIN badges b ON b.user_id = users.id " &
             "LEFT JOIN pictures p ON p.id = users.picture_id WHERE " &
             "users.deleted_at IS NULL ORDER BY users.updated_at asc "
        End If

        RaiseLoggedEvent(sSQL, Logging.LOG_TYPE.VERBOSE)

        Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSQL, Nothing, Nothing, sError)
        ' downloadLimit is the selected row count, used only in the progress log written every 100
        ' successful rows.
        Dim downloadLimit As Integer = If(dt IsNot Nothing, dt.Rows.Count, 0)
        Dim downloadCount As Integer = 0

        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            For Each r As DataRow In dt.Rows
                Dim common_id As String = ""
                Dim last_name As String = ""
                Dim first_name As String = ""
                Dim mi As String = ""
                Dim id As Integer = NullToInteger(r("id"), -1)
                Dim inactive As Boolean = False
                Dim pictureId As Integer = -1
                Dim image() As Byte

                common_id = NullToString(r("common_id"), "")
                last_name = NullToString(r("last_name"), "")
                first_name = NullToString(r("first_name"), "")
                mi = NullToString(r("mi"), "")

                ' A user without a common id is skipped, and the watermark is set straight to its
                ' updated_at without a comparison so partial runs move past it.
                If String.IsNullOrEmpty(common_id) Then
                    RaiseLoggedEvent("User- " & first_name & " " & last_name & " has no common id.  User skipped.", Logging.LOG_TYPE.WARNING)
                    _dtLastPushedUser = NullToDate(r("updated_at"))
                    Continue For
                End If

                ' A missing picture becomes an empty byte array rather than DBNull for the @IMAGE
                ' parameter.
                If Not (IsDBNull(r("picture"))) Then
                    image = r("picture")
                Else
                    image = New Byte(-1) {}
                End If

                inactive = False
                Dim CardHolderParameters As New List(Of GalaxyAPIDBParameter)
                CardHolderParameters.Add(New GalaxyAPIDBParameter("@COMMON_ID", SqlDbType.NVarChar, common_id, 1, -1))
                CardHolderParameters.Add(New GalaxyAPIDBParameter("@LAST_NAME", SqlDbType.NVarChar, last_name, 1, -1))
                CardHolderParameters.Add(New GalaxyAPIDBParameter("@FIRST_NAME", SqlDbType.NVarChar, first_name, 1, -1))
                CardHolderParameters.Add(New GalaxyAPIDBParameter("@MIDDLE_NAME", SqlDbType.NVarChar, mi, 1, -1))
                CardHolderParameters.Add(New GalaxyAPIDBParameter("@INACTIVE", SqlDbType.Bit, inactive, 1, -1))
                CardHolderParameters.Add(New GalaxyAPIDBParameter("@IMAGE", SqlDbType.Image, image, 1, -1))
                ' @USER_ID_OUT is added last because the returned id is read from the list's final
                ' element after the call.
                CardHolderParameters.Add(New GalaxyAPIDBParameter("@USER_ID_OUT", SqlDbType.Int, pictureId, 2, -1))
                ' A procedure result of zero counts as failure. So does a returned id of zero or
                ' less, even when the call itself succeeded.
                bSuccess = (cGalaxy.ExecuteStoredProcedure(_SP_CreateOrUpdateCardHolder, CardHolderParameters, sError) <> 0)

                Dim iExtId As Integer = CardHolderParameters(CardHolderParameters.Count - 1).value
                If (iExtId <= 0) Then
                    bSuccess = False
                End If

                If Not (bSuccess) Then
                    RaiseLoggedEvent("Failed to add user to Galaxy: " & sError, Logging.LOG_TYPE.ERROR)
                    Exit For ' when an SP fails don't keep running to the end. 
                Else
                    downloadCount = downloadCount + 1
                    If (downloadCount Mod 100 = 0) Then
                        RaiseLoggedEvent("Uploaded " & downloadCount & "/" & downloadLimit & " users", Logging.LOG_TYPE.WARNING)
                    End If

                    ' The remote id becomes the user's external_id so that later pulls match this
                    ' user; if the update fails, the log warns of a possible duplicate.
                    Dim userUpdateStr As String = "UPDATE users SET external_id=" & iExtId & " WHERE id=" & id
                    If (g_dbConn.ExecuteNonQuery(userUpdateStr, sError, Nothing, Nothing) <= 0) Then
                        RaiseLoggedEvent("Failed to update user's external id: " & vbCrLf &
                                         "ID- " & id & vbCrLf &
                                         "External_id- " & iExtId & vbCrLf &
                                         "This may cause a duplicate record to be pulled into XPressEntry. " & vbCrLf & sError, Logging.LOG_TYPE.ERROR)
                    End If

                    ' Rows arrive in updated_at order, so this normally just moves the watermark
                    ' to the current row.
                    Dim dtLastUpdated As DateTime = NullToDate(r("updated_at"))

                    If dtLastUpdated > _dtLastPushedUser Then
                        _dtLastPushedUser = dtLastUpdated
                    End If
                End If
            Next
        End If

        ' bSuccess reflects the last row that reached the procedure; skipped rows leave it
        ' unchanged.
        If bSuccess Then
            RaiseLoggedEvent("Finished uploading users. Successfully uploaded " & downloadCount & "/" & downloadLimit & " users", Logging.LOG_TYPE.WARNING)
        Else
            RaiseLoggedEvent("Error uploading users: " & sError, Logging.LOG_TYPE.ERROR)
        End If

        Return bSuccess
    End Function

    Private Function InActivateCardholderInGalaxy(bPartial As Boolean)
        RaiseLoggedEvent("Checking for inactive users in Galaxy", Logging.LOG_TYPE.WARNING)
        Dim sError As String = ""
        Dim bSuccess As Boolean = True
        Dim s_dtLastUserSetInactive As String = Format(_dtLastUserSetInactive, "yyyy-MM-dd HH:mm:ss.FFFFFFF")
        Dim sSQL As String = ""
        If (bPartial) Then
            sSQL = "SELECT u." & _UserCommonIdField & " as common_id, u.deleted_at FROM users u WHERE u.deleted_at > '" & s_dtLastUserSetInactive & "' AND u.deleted_at IS NOT NULL ORDER BY u.deleted_at asc "
        Else
            sSQL = "SELECT u." & _UserCommonIdField & " as common_id, u.deleted_at FROM users u WHERE u.deleted_at IS NOT NULL ORDER BY u.deleted_at asc "
        End If

        RaiseLoggedEvent(sSQL, Logging.LOG_TYPE.VERBOSE)
        Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSQL, Nothing, Nothing, sError)
        Dim downloadLimit As Integer = 0
        Dim downloadCount As Integer = 0

        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            downloadLimit = dt.Rows.Count
            For Each r As DataRow In dt.Rows
                Dim common_id As String = ""
                common_id = NullToString(r("common_id"), "")

                Dim listParameters As New List(Of GalaxyAPIDBParameter)
                listParameters.Add(New GalaxyAPIDBParameter("@COMMON_ID", SqlDbType.NVarChar, common_id, 1, -1))

                listParameters.Add(New GalaxyAPIDBParameter("@INACTIVE", SqlDbType.Bit, 1, 1, -1))
                ' A procedure result of zero is treated as failure.
                bSuccess = (cGalaxy.ExecuteStoredProcedure(_SP_Inactivate_CardHolder, listParameters, sError) <> 0)

                If Not (bSuccess) Then
                    RaiseLoggedEvent("Failed to set user inactive in Galaxy: " & sError, Logging.LOG_TYPE.ERROR)
                    Exit For ' when an SP fails don't keep running to the end. 
                Else
                    downloadCount = downloadCount + 1
                    If (downloadCount Mod 100 = 0) Then
                        RaiseLoggedEvent("Uploaded " & downloadCount & "/" & downloadLimit & " users", Logging.LOG_TYPE.WARNING)
                    End If

                    Dim dtLastUpdated As DateTime = NullToDate(r("deleted_at"))
                    If dtLastUpdated > _dtLastUserSetInactive Then
                        _dtLastUserSetInactive = dtLastUpdated
                    End If

                End If

            Next
        End If

        If bSuccess Then
            RaiseLoggedEvent("Finished setting users inactive. Uploaded " & downloadCount & "/" & downloadLimit & " inactive users", Logging.LOG_TYPE.WARNING)
        Else
            RaiseLoggedEvent("Failed to set users inactive: " & sError, Logging.LOG_TYPE.ERROR)
        End If

        Return bSuccess

    End Function

    ''' <summary>
    ''' Sends badges of non-deleted users to the create-or-update card procedure and stores the
    ''' returned card id in badges.external_id. Only badges with a non-empty badge_no, a non-empty
    ''' common id and a facility_code in the _FCToSend list are selected; partial runs further
    ''' require updated_at after _dtLastPushedBadge. The users_udfs join supplies the user's value
    ''' for UDF _UDFAccessID as ACCESS_PROFILE. The first failing row ends the loop.
    ''' </summary>
    Public Function PushUpdatedBadgesToGalaxy(bPartial As Boolean)
        RaiseLoggedEvent("Updating badges in Galaxy", Logging.LOG_TYPE.WARNING)
        Dim sError As String = ""
        Dim bSuccess As Boolean = True
        Dim newBadges As New List(Of Models.BaseData)
        Dim s_dtLastPushedBadge As String = Format(_dtLastPushedBadge, "yyyy-MM-dd HH:mm:ss.FFFFFFF")
        Dim sSQL As String = ""
        If (bPartial) Then
            sSQL = "SELECT b.id, b.badge_no, b.facility_code, b.activation_date, b.expiration_date, b.invalid, b.external_data, " &
              "b.updated_at, u.external_data as user_external_data, u." & _UserCommonIdField & " as common_id, u.first_name, u.last_name, " &
              "uu.value as 'ACCESS_PROFILE' FROM badges b LEFT JOIN users u ON u.id = b.user_id " &
              "LEFT JOIN users_udfs uu ON uu.user_id = u.id AND uu.udf_id = " & _UDFAccessID &
              " WHERE b.badge_no <> '' AND u." & _UserCommonIdField & " <> '' AND u." & _UserCommonIdField & " IS NOT NULL AND b.updated_at > '" & s_dtLastPushedBadge & "' AND b.deleted_at IS NULL AND u.deleted_at IS NULL AND " &
              "b.facility_code IN(" & _FCToSend & ") ORDER BY b.updated_at asc "

        Else
            sSQL = "SELECT b.id, b.badge_no, b.facility_code, b.activation_date, b.expiration_date, b.invalid, b.external_data, " &
              "b.updated_at, u.external_data as user_external_data, u." & _UserCommonIdField & " as common_id, u.first_name, u.last_name, " &
              "uu.value as 'ACCESS_PROFILE' FROM badges b LEFT JOIN users u ON u.id = b.user_id " &
              "LEFT JOIN users_udfs uu ON uu.user_id = u.id AND uu.udf_id = " & _UDFAccessID &
              " WHERE b.badge_no <> '' AND u." & _UserCommonIdField & " <> '' AND u." & _UserCommonIdField & " IS NOT NULL AND b.deleted_at IS NULL AND u.deleted_at IS NULL AND " &
              "b.facility_code IN(" & _FCToSend & ") ORDER BY b.updated_at asc "
        End If


        ' Unlike the other pushes, this query is logged at WARNING level.
        RaiseLoggedEvent(sSQL, Logging.LOG_TYPE.WARNING)
        Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSQL, Nothing, Nothing, sError)
        Dim downloadLimit As Integer = If(dt IsNot Nothing, dt.Rows.Count, 0)
        Dim downloadCount As Integer = 0

        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            For Each r As DataRow In dt.Rows

                Dim id As Integer = NullToInteger(r("id"), -1)
                Dim common_id As String = NullToString(r("common_id"), "")
                Dim last_name As String = NullToString(r("last_name"), "")
                Dim first_name As String = NullToString(r("first_name"), "")

                Dim sCardNumberStr As String = NullToString(r("badge_no"), "")
                Dim iCardNumber As Integer = -1
                ' The card number goes out as an Int parameter, so a badge number such as 12A4
                ' cannot be sent. It is skipped and the watermark jumps to its updated_at.
                If (int32.TryParse(sCardNumberStr, iCardNumber) = False) Then
                    RaiseLoggedEvent("Badge #" & sCardNumberStr & " Name: " & first_name & " " & last_name & " has a non numeric badge number.  Badge skipped.", Logging.LOG_TYPE.WARNING)
                    _dtLastPushedBadge = NullToDate(r("updated_at"))
                    Continue For
                End If
                If String.IsNullOrEmpty(common_id) Then
                    RaiseLoggedEvent("Badge #" & sCardNumberStr & " Name: " & first_name & " " & last_name & " has an empty common id.  Common field- " & _UserCommonIdField & ".  Badge skipped.", Logging.LOG_TYPE.WARNING)
                    _dtLastPushedBadge = NullToDate(r("updated_at"))
                    Continue For
                End If

                Dim iFacilityCode As Integer = NullToInteger(r("facility_code"), 0)
                ' Every card is sent with the TWENTY_SIX_BIT_WEIGAND code, whatever the badge.
                Dim CardTechnology As Integer = GALAXY_CARD_TECHNOLOGY.TWENTY_SIX_BIT_WEIGAND
                ' Any non-empty invalid text, such as Expired set by GalaxyMapBadge, disables the
                ' card; an empty or null value keeps it enabled.
                Dim Inactive As Integer = IIf(String.IsNullOrEmpty(NullToString(r("invalid"), "")), 0, 1)

                ' In the dates below, a missing activation date becomes the current time and a
                ' stored one is parsed and passed through ToLocalTime. A missing expiration
                ' becomes a fixed far-future date, and a stored one is parsed without conversion.
                Dim sCardId As String = ""
                'always pass the current activation date and restart expiration to prevent a blank screen
                Dim ActivateDate As DateTime = If(String.IsNullOrEmpty(NullToString(r("activation_date"), "")) = True, DateTime.Now, DateTime.Parse(r("activation_date")).ToLocalTime)

                'always pass the current activation date and restart expiration to prevent a blank screen
                Dim ExpireDate As DateTime = If(String.IsNullOrEmpty(NullToString(r("expiration_date"), "")), New DateTime(2099, 1, 1), DateTime.Parse(r("expiration_date")))

                Dim AccessProfile As String = NullToString(r("ACCESS_PROFILE"), "")

                Dim CardParameters As New List(Of GalaxyAPIDBParameter)
                CardParameters.Add(New GalaxyAPIDBParameter("@COMMON_ID", SqlDbType.NVarChar, common_id, 1, -1))
                CardParameters.Add(New GalaxyAPIDBParameter("@ID_CODE", SqlDbType.Int, iCardNumber, 1, -1))
                CardParameters.Add(New GalaxyAPIDBParameter("@FACILITY_CODE", SqlDbType.Int, iFacilityCode, 1, -1))
                CardParameters.Add(New GalaxyAPIDBParameter("@CARD_TECHNOLOGY", SqlDbType.SmallInt, CardTechnology, 1, -1))
                CardParameters.Add(New GalaxyAPIDBParameter("@ACTIVE_DATE", SqlDbType.DateTime2, ActivateDate, 1, -1))
                CardParameters.Add(New GalaxyAPIDBParameter("@EXPIRE_DATE", SqlDbType.DateTime2, ExpireDate, 1, -1))
                CardParameters.Add(New GalaxyAPIDBParameter("@CARD_DISABLED", SqlDbType.Bit, Inactive, 1, -1))
                CardParameters.Add(New GalaxyAPIDBParameter("@ACCESS_PROFILE", SqlDbType.NVarChar, AccessProfile, 1, -1))
                ' @CARD_ID_OUT is text of up to 20 characters and is added last, because its value
                ' is read back from the final element. An empty value means the card was not
                ' stored.
                CardParameters.Add(New GalaxyAPIDBParameter("@CARD_ID_OUT", SqlDbType.NVarChar, sCardId, 2, 20))
                bSuccess = (cGalaxy.ExecuteStoredProcedure(_SP_CreateOrUpdateCard, CardParameters, sError) <> 0)

                Dim CardExtId As String = CardParameters(CardParameters.Count - 1).value
                If (String.IsNullOrEmpty(CardExtId)) Then
                    bSuccess = False
                End If

                If Not (bSuccess) Then
                    sError = sError & vbCrLf & "Badge Number- " & iCardNumber
                    RaiseLoggedEvent("Failed to add badge to Galaxy: " & sError, Logging.LOG_TYPE.ERROR)
                    Exit For ' when an SP fails don't keep running to the end. 
                Else
                    downloadCount = downloadCount + 1
                    If (downloadCount Mod 100 = 0) Then
                        RaiseLoggedEvent("Uploaded " & downloadCount & "/" & downloadLimit & " badges", Logging.LOG_TYPE.WARNING)
                    End If

                    ' Single quotes in the returned id are doubled before it is spliced into the
                    ' UPDATE.
                    Dim userUpdateStr As String = "UPDATE badges SET external_id='" & Replace(CardExtId, "'", "''") & "' WHERE id=" & id
                    If (g_dbConn.ExecuteNonQuery(userUpdateStr, sError, Nothing, Nothing) <= 0) Then
                        RaiseLoggedEvent("Failed to update user's external id: " & vbCrLf &
                                         "ID- " & id & vbCrLf &
                                         "External_id- " & CardExtId & vbCrLf &
                                         sError, Logging.LOG_TYPE.ERROR)
                    End If

                    Dim dtLastUpdated As DateTime = NullToDate(r("updated_at"))

                    If dtLastUpdated > _dtLastPushedBadge Then
                        _dtLastPushedBadge = dtLastUpdated
                    End If
                End If
            Next
        End If

        If bSuccess Then
            RaiseLoggedEvent("Finished uploading badges. Uploaded " & downloadCount & "/" & downloadLimit & " badges", Logging.LOG_TYPE.WARNING)
        Else
            RaiseLoggedEvent("Failed to upload badges: " & sError, Logging.LOG_TYPE.ERROR)
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Sends each soft-deleted local badge to the delete-card procedure in deleted_at order,
    ''' identified by its owner's common id, numeric badge number and facility code. Partial runs
    ''' take only deletions after _dtLastDeletedBadge. Badges with a non-numeric number or no common
    ''' id are skipped and set the watermark directly.
    ''' </summary>
    Private Function DeleteBadgesInGalaxy(bPartial As Boolean)
        RaiseLoggedEvent("Deleting Galaxy badges that are deleted in XPE", Logging.LOG_TYPE.WARNING)
        Dim sError As String = ""
        Dim bSuccess As Boolean = True
        Dim s_dtLastDeletedBadge As String = Format(_dtLastDeletedBadge, "yyyy-MM-dd HH:mm:ss.FFFFFFF")

        Dim sSQL As String = ""
        If (bPartial) Then
            sSQL = "SELECT u." & _UserCommonIdField & " as common_id, b.deleted_at, b.badge_no, b.facility_code" &
               " FROM badges b LEFT JOIN users u ON u.id = b.user_id WHERE b.deleted_at > '" & s_dtLastDeletedBadge & "' " &
               "AND b.deleted_at IS NOT NULL ORDER BY b.deleted_at asc "
        Else
            sSQL = "SELECT u." & _UserCommonIdField & " as common_id, b.deleted_at, b.badge_no, b.facility_code" &
               " FROM badges b LEFT JOIN users u ON u.id = b.user_id WHERE b.deleted_at IS NOT NULL " &
               "ORDER BY b.deleted_at asc "
        End If

        RaiseLoggedEvent(sSQL, Logging.LOG_TYPE.VERBOSE)
        Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSQL, Nothing, Nothing, sError)
        Dim downloadLimit As Integer = 0
        Dim downloadCount As Integer = 0

        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            downloadLimit = dt.Rows.Count
            For Each r As DataRow In dt.Rows
                Dim common_id As String = NullToString(r("common_id"), "")
                Dim sCardNumStr As String = NullToString(r("badge_no"), "")
                Dim iFC As Integer = NullToInteger(r("facility_code"), 0)
                Dim iCardNumber As Integer = -1
                If (int32.TryParse(sCardNumStr, iCardNumber) = False) Then
                    RaiseLoggedEvent("Badge #" & sCardNumStr & " has a non numeric badge number.  Badge marked for delete skipped.", Logging.LOG_TYPE.WARNING)
                    _dtLastDeletedBadge = NullToDate(r("deleted_at"))
                    Continue For
                End If

                If String.IsNullOrEmpty(common_id) Then
                    RaiseLoggedEvent("Badge #" & sCardNumStr & " does not have a common id.  Badge marked for delete skipped.", Logging.LOG_TYPE.WARNING)
                    _dtLastDeletedBadge = NullToDate(r("deleted_at"))
                    Continue For
                End If

                Dim listParameters As New List(Of GalaxyAPIDBParameter)
                listParameters.Add(New GalaxyAPIDBParameter("@COMMON_ID", SqlDbType.NVarChar, common_id, 1, -1))
                listParameters.Add(New GalaxyAPIDBParameter("@CARD_ID", SqlDbType.Int, iCardNumber, 1, -1))
                listParameters.Add(New GalaxyAPIDBParameter("@FACILITY_CODE", SqlDbType.Int, iFC, 1, -1))

                Dim iExecuteResult As Integer = cGalaxy.ExecuteStoredProcedure(_SP_DELETE_Card, listParameters, sError)
                ' Unlike the other pushes, any non-negative result counts as success here, zero
                ' included.
                If iExecuteResult >= 0 Then
                    bSuccess = True
                Else
                    bSuccess = False
                End If

                If Not (bSuccess) Then
                    RaiseLoggedEvent("Failed to set user inactive in Galaxy: " & sError, Logging.LOG_TYPE.ERROR)
                    Exit For ' when an SP fails don't keep running to the end. 
                Else
                    downloadCount = downloadCount + 1
                    If (downloadCount Mod 100 = 0) Then
                        RaiseLoggedEvent("Uploaded " & downloadCount & "/" & downloadLimit & " deleted badges", Logging.LOG_TYPE.WARNING)
                    End If

                    Dim dtLastUpdated As DateTime = NullToDate(r("deleted_at"))
                    If dtLastUpdated > _dtLastDeletedBadge Then
                        _dtLastDeletedBadge = dtLastUpdated
                    End If
                End If

            Next
        End If

        If bSuccess Then
            RaiseLoggedEvent("Finished deleting badges in Galaxy that were deleted in XPE. Successfully deleted " & downloadCount & "/" & downloadLimit & " badges", Logging.LOG_TYPE.WARNING)
        Else
            RaiseLoggedEvent("Failed to delete badges in Galaxy: " & sError, Logging.LOG_TYPE.ERROR)
        End If

        Return bSuccess

    End Function


    ''' <summary>
    ''' Creates itotalUsers synthetic cardholders with consecutive common ids, each named Test User
    ''' n and carrying the same image from a fixed local file. For itotalUsers 3 and
    ''' iStartingCommonId 500 it sends 500, 501 and 502. Nothing is written locally and no watermark
    ''' changes; the first failed call ends the loop.
    ''' </summary>
    Public Function PushTestUsersToGalaxy(itotalUsers As Integer, iStartingCommonId As Integer) As Boolean
        RaiseLoggedEvent("Updating Test Users in Galaxy", Logging.LOG_TYPE.WARNING)
        Dim bSuccess As Boolean = True
        Dim sError As String = ""

        Dim downloadCount As Integer = 0

        For i As Integer = iStartingCommonId To iStartingCommonId + itotalUsers - 1


            Dim common_id As String = i.ToString
            Dim last_name As String = "User " + i.ToString
            Dim first_name As String = "Test"
            Dim mi As String = ""
            Dim inactive As Boolean = False
            Dim pictureId As Integer = -1
            Dim image() As Byte = Nothing

            ' The bitmap is loaded inside the loop, once per user, and disposed after conversion
            ' to bytes.
            Using bmp As New Bitmap("c:\Users\ralvaria\Downloads\babyfacesmall.jpg")
                image = ImageToByteArray(bmp)
            End Using

            inactive = False
            Dim CardHolderParameters As New List(Of GalaxyAPIDBParameter)
            CardHolderParameters.Add(New GalaxyAPIDBParameter("@COMMON_ID", SqlDbType.NVarChar, common_id, 1, -1))
            CardHolderParameters.Add(New GalaxyAPIDBParameter("@LAST_NAME", SqlDbType.NVarChar, last_name, 1, -1))
            CardHolderParameters.Add(New GalaxyAPIDBParameter("@FIRST_NAME", SqlDbType.NVarChar, first_name, 1, -1))
            CardHolderParameters.Add(New GalaxyAPIDBParameter("@MIDDLE_NAME", SqlDbType.NVarChar, mi, 1, -1))
            CardHolderParameters.Add(New GalaxyAPIDBParameter("@INACTIVE", SqlDbType.Bit, inactive, 1, -1))
            CardHolderParameters.Add(New GalaxyAPIDBParameter("@IMAGE", SqlDbType.Image, image, 1, -1))
            CardHolderParameters.Add(New GalaxyAPIDBParameter("@USER_ID_OUT", SqlDbType.Int, pictureId, 2, -1))
            bSuccess = (cGalaxy.ExecuteStoredProcedure(_SP_CreateOrUpdateCardHolder, CardHolderParameters, sError) <> 0)

            ' The returned id is checked for a positive value but not stored anywhere.
            If (CInt(CardHolderParameters(CardHolderParameters.Count - 1).value) <= 0) Then
                bSuccess = False
            End If

            If Not (bSuccess) Then
                RaiseLoggedEvent("Failed to add user to Galaxy: " & sError, Logging.LOG_TYPE.ERROR)
                Exit For ' when an SP fails don't keep running to the end. 
            Else
                downloadCount = downloadCount + 1
                If (downloadCount Mod 100 = 0) Then
                    RaiseLoggedEvent("Uploaded " & downloadCount & "/" & itotalUsers & " users", Logging.LOG_TYPE.WARNING)
                End If

            End If
        Next

        If bSuccess Then
            RaiseLoggedEvent("Finished uploading users. Successfully uploaded " & downloadCount & "/" & itotalUsers & " users", Logging.LOG_TYPE.WARNING)
        Else
            RaiseLoggedEvent("Error uploading users: " & sError, Logging.LOG_TYPE.ERROR)
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Returns the newest remote change time stored in a table's external_data (seconds since 1970)
    ''' as date text to use as sLastUpdate. It returns an empty string when no such row exists, the
    ''' converted value is null, or conversion throws. sTable is spliced into the SQL, so it must be
    ''' an existing table name.
    ''' </summary>
    Private Function GetLastExternalData(sTable As String, conn As Data.Common.DbConnection, trans As Data.Common.DbTransaction) As String
        Dim sSQL As String = ""
        ' SQLite and the other engine need different epoch conversions and row limits. Both order
        ' by the converted time rather than the raw text, so 100 ranks above 99.
        If g_dbConn.ConnectionType() = "System.Data.SQLite" Then
            sSQL = "SELECT datetime(external_data, 'unixepoch') as epoch, external_data FROM " & sTable & " WHERE external_data IS NOT NULL ORDER BY datetime(external_data, 'unixepoch') DESC LIMIT 1"
        Else
            sSQL = "SELECT TOP 1 " &
                    "DATEADD(second, CAST(external_data AS decimal(18,4)), CAST('1970-01-01 00:00:00' AS datetime)) as epoch, " &
                    "external_data FROM " & sTable & " WHERE external_data IS NOT NULL ORDER BY DATEADD(second, CAST(external_data AS Decimal(18,4)), CAST('1970-01-01 00:00:00' AS datetime)) DESC"
        End If

        Dim dtLastZoneRows As Data.DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans, "")
        If dtLastZoneRows IsNot Nothing AndAlso dtLastZoneRows.Count > 0 Then
            Try
                If dtLastZoneRows(0)(0) Is DBNull.Value Then
                    Return ""
                Else
                    Dim sExternalData As String = NullToString(dtLastZoneRows(0)("external_data"), "")
                    Dim retDate As String = ""

                    'we need to offset the time as a half second. SQL keeps
                    'only to the second while Galaxy will return partial seconds
                    'if we keep these times the same we will lose records when a
                    'half second differential is created in the epoch conversion
                    Dim d As DateTime = dtLastZoneRows(0)("epoch")
                    d = d.AddMilliseconds(500)
                    ' ToShortDateString follows the current culture, and the seconds-only time
                    ' format leaves the added milliseconds out of the text.
                    retDate = d.ToShortDateString & " " & d.ToString("HH:mm:ss")

                    ' The original fractional part of external_data is appended. For 86400.25 the
                    ' result is the short date one day after the epoch, then 00:00:00, then .25.
                    If sExternalData.Contains(".") Then retDate += sExternalData.Substring(sExternalData.IndexOf("."))

                    Return retDate
                End If
            Catch e As Exception
                RaiseLoggedEvent("GetLastExternalData Error: " & e.Message, Logging.LOG_TYPE.ERROR)
                Return ""
            End Try
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Builds a Hashtable keyed by LISTS value holding each table's newest stored remote change
    ''' time, using one shared connection. NONE and OCCUPANCY get no key, and USERS and BADGES are
    ''' left out when a master does not pull them. Exceptions are swallowed, so a failure partway
    ''' leaves later lists without keys; their steps then receive Nothing, which VB compares equal
    ''' to an empty string.
    ''' </summary>
    Private Function GetCurrentVersions() As Hashtable
        Dim col As New Hashtable
        Dim conn As Data.Common.DbConnection = Nothing
        Dim trans As Data.Common.DbTransaction = Nothing
        Try
            Dim bGetBadges As Boolean = True
            If _IsMaster And Not _PullUsersBadgesIfMaster Then
                bGetBadges = False
            End If

            conn = g_dbConn.CreateDbConnection("")
            conn.Open()
            For Each table As DataManagerBase.modDataManagerEnums.LISTS In [Enum].GetValues(GetType(DataManagerBase.modDataManagerEnums.LISTS))
                Select Case table
                    ' NONE and OCCUPANCY get no entry.
                    Case DataManagerBase.modDataManagerEnums.LISTS.NONE
                    Case DataManagerBase.modDataManagerEnums.LISTS.USERS
                        If (bGetBadges) Then
                            col(table) = GetLastExternalData("users", conn, trans)
                        End If
                    Case DataManagerBase.modDataManagerEnums.LISTS.ACTIVITIES
                        ' ACTIVITIES reads from badge_activities, whose name differs from the enum
                        ' name.
                        col(table) = GetLastExternalData("badge_activities", conn, trans)
                    Case DataManagerBase.modDataManagerEnums.LISTS.BADGES
                        If (bGetBadges) Then
                            col(table) = GetLastExternalData("badges", conn, trans)
                        End If
                    Case DataManagerBase.modDataManagerEnums.LISTS.OCCUPANCY
                    Case Else
                        ' Every other list uses its enum name as the table name, so each of those
                        ' names must match a local table.
                        col(table) = GetLastExternalData(table.ToString, conn, trans)
                End Select
            Next
        Catch e As Exception
        Finally
            If (conn IsNot Nothing) Then
                If (conn.State = ConnectionState.Open) Then conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        End Try
        Return col
    End Function

    Public Enum ChannelTransport As Short
        Pipe = 0
        Tcp = 1
        Http = 2
        Https = 3
    End Enum

    Private Enum GALAXY_CARD_TECHNOLOGY As Integer
        TWENTY_SIX_BIT_WEIGAND = 3
        HID_CORP_1K_COMP = 6
        HID_CORP_1K_COMP_48_BIT = 11
        HID_27_BIT = 13
    End Enum

    ''' <summary>
    ''' Maps one cardholder row to UserData; absent or null columns come through GetRowData as
    ''' Nothing. EMPLOYEE_ID becomes the external id, and MODIFIED_DATE becomes the epoch seconds
    ''' that GetLastExternalData later reads back. CARD_DISABLED is kept in external_data_2, where
    ''' GalaxyMapBadge reads it to mark that user's badges User Disabled.
    ''' </summary>
    Private Function GalaxyMapUser(ByVal dtGalaxyUser As DataRow) As Models.UserData
        Dim u As New Models.UserData
        u.external_id = GetRowData(dtGalaxyUser, "EMPLOYEE_ID")

        ' A null MODIFIED_DATE converts to the default Date, which gives a large negative number
        ' of seconds.
        Dim dtModif As Date = GetRowData(dtGalaxyUser, "MODIFIED_DATE")
        u.external_data = (dtModif - dt1970).TotalSeconds

        u.first_name = GetRowData(dtGalaxyUser, "FIRST_NAME")
        u.last_name = GetRowData(dtGalaxyUser, "LAST_NAME")
        u.mi = GetRowData(dtGalaxyUser, "MIDDLE_NAME")
        u.telephone = GetRowData(dtGalaxyUser, "PHONE")
        u.address_zip = GetRowData(dtGalaxyUser, "POSTAL_CODE")
        u.state = GetRowData(dtGalaxyUser, "STATE")
        u.address_city = GetRowData(dtGalaxyUser, "CITY")
        u.address_line_1 = GetRowData(dtGalaxyUser, "ADDRESS1")
        u.address_line_2 = GetRowData(dtGalaxyUser, "ADDRESS2")
        u.email = GetRowData(dtGalaxyUser, "EMAIL")
        u.external_data_2 = GetRowData(dtGalaxyUser, "CARD_DISABLED")

        Return u
    End Function

    ''' <summary>
    ''' EMPLOYEE_ID and IMAGE are read by indexing the row directly rather than through GetRowData,
    ''' so a missing column throws here. WHEN_SAVED supplies the epoch seconds.
    ''' </summary>
    Private Function GalaxyMapPicture(ByVal dtGalaxyPic As DataRow) As Models.PictureData
        Dim u As New Models.PictureData
        u.external_id = dtGalaxyPic("EMPLOYEE_ID")

        Dim dtModif As Date = GetRowData(dtGalaxyPic, "WHEN_SAVED")
        u.external_data = (dtModif - dt1970).TotalSeconds

        u.picture = dtGalaxyPic("IMAGE")
        u.employee_no = dtGalaxyPic("EMPLOYEE_ID")
        Return u
    End Function

    ''' <summary>
    ''' Maps a card row to BadgeData and works out its invalid text. The external id is
    ''' CARD_ID_EMPLOYEE_ID, which AddActivity splits back on the underscore. The badge number is
    ''' the first non-empty value of ID_CODE_26W, HID_CORP1K_ID and CUST_CARD_F2, falling back to
    ''' FULL_CARD_CODE.
    ''' </summary>
    Private Function GalaxyMapBadge(ByVal dtGalaxyBadge As DataRow, conn As Data.Common.DbConnection) As Models.BadgeData
        Dim b As New Models.BadgeData
        Dim dActive As DateTime = New DateTime(1970, 1, 1)
        Dim dExpire As DateTime = New DateTime(1970, 1, 1)
        Dim bCheckActiveDate As Boolean = False
        Dim bCheckExpirationDate As Boolean = False

        b.external_id = GetRowData(dtGalaxyBadge, "CARD_ID") & "_" & GetRowData(dtGalaxyBadge, "EMPLOYEE_ID")

        Dim dtModif As Date = GetRowData(dtGalaxyBadge, "MODIFIED_DATE")
        b.external_data = (dtModif - dt1970).TotalSeconds

        If Not String.IsNullOrEmpty(GetRowData(dtGalaxyBadge, "ID_CODE_26W")) Then
            b.badge_no = GetRowData(dtGalaxyBadge, "ID_CODE_26W")
        ElseIf Not String.IsNullOrEmpty(GetRowData(dtGalaxyBadge, "HID_CORP1K_ID")) Then
            b.badge_no = GetRowData(dtGalaxyBadge, "HID_CORP1K_ID")
        ElseIf Not String.IsNullOrEmpty(GetRowData(dtGalaxyBadge, "CUST_CARD_F2")) Then
            b.badge_no = GetRowData(dtGalaxyBadge, "CUST_CARD_F2")
        Else
            b.badge_no = GetRowData(dtGalaxyBadge, "FULL_CARD_CODE")
        End If

        b.external_data_2 = GetRowData(dtGalaxyBadge, "EMPLOYEE_ID")

        ' The owning user is found by the prefixed EMPLOYEE_ID on the caller's connection; SQLite
        ' uses LIMIT 1, other engines TOP 1. No match gives user_id -1 and the reason No
        ' Cardholder Found.
        Dim relatedUserList As New List(Of Data.Common.DbParameter)
        relatedUserList.Add(g_dbConn.NewDbParameter("external_id", Data.DbType.String, GetExternalIDPrefix() & GetRowData(dtGalaxyBadge, "EMPLOYEE_ID")))
        Dim sRelatedUserSQL As String = "SELECT id, external_id, external_data_2 from users where external_id=@external_id LIMIT 1"
        If g_dbConn.ConnectionType() <> "System.Data.SQLite" Then sRelatedUserSQL = "SELECT TOP 1 id, external_id, external_data_2 from users where external_id=@external_id"
        Dim relatedUser As DataTable = g_dbConn.GetDataTableBySQL(sRelatedUserSQL, relatedUserList, conn, Nothing, "")
        If relatedUser Is Nothing OrElse
            relatedUser.Rows Is Nothing OrElse
            relatedUser.Rows.Count = 0 Then
            b.user_id = -1
            b.invalid = "No Cardholder Found"
        Else
            b.user_id = NullToInteger(relatedUser.Rows.Item(0).Item("id"), -1)

            ' A disabled user outranks a disabled card: with both flags set, the badge reads User
            ' Disabled.
            Dim cardDisabled As Boolean = CBool(GetRowData(dtGalaxyBadge, "CARD_DISABLED"))
            If (NullToBoolean(relatedUser.Rows.Item(0).Item("external_data_2"))) Then
                b.invalid = "User Disabled"
            ElseIf cardDisabled Then
                b.invalid = "Disabled"
            Else
                b.invalid = ""
            End If

        End If

        ' Dates may arrive as Date values or as text, and text is parsed. A parse failure leaves
        ' the date unchecked instead of failing the badge.
        If Not String.IsNullOrEmpty(GetRowData(dtGalaxyBadge, "ACTIVE_DATE")) Then
            Try
                If Not TypeOf GetRowData(dtGalaxyBadge, "ACTIVE_DATE") Is DBNull AndAlso Not TypeOf GetRowData(dtGalaxyBadge, "ACTIVE_DATE") Is Date Then
                    b.activation_date = DateTime.Parse(GetRowData(dtGalaxyBadge, "ACTIVE_DATE"))
                Else
                    b.activation_date = GetRowData(dtGalaxyBadge, "ACTIVE_DATE")
                End If
                dActive = b.activation_date
                bCheckActiveDate = True
            Catch e As Exception
                bCheckActiveDate = False
            End Try
        End If


        If Not String.IsNullOrEmpty(GetRowData(dtGalaxyBadge, "EXPIRE_DATE")) Then
            Try
                If Not TypeOf GetRowData(dtGalaxyBadge, "EXPIRE_DATE") Is DBNull AndAlso Not TypeOf GetRowData(dtGalaxyBadge, "EXPIRE_DATE") Is Date Then
                    b.expiration_date = DateTime.Parse(GetRowData(dtGalaxyBadge, "EXPIRE_DATE"))
                Else
                    b.expiration_date = GetRowData(dtGalaxyBadge, "EXPIRE_DATE")
                End If
                dExpire = b.expiration_date
                bCheckExpirationDate = True
            Catch e As Exception
                bCheckExpirationDate = False
            End Try
        End If

        ' Reasons are ranked. An earlier reason (no cardholder, user or card disabled) is kept;
        ' otherwise Not Active Yet applies when activation is after now, then Expired when
        ' expiration is at or before now. An enabled card that activates tomorrow and expired
        ' yesterday therefore reads Not Active Yet.
        If Not (b.invalid = "") Then
            b.invalid = b.invalid
        ElseIf bCheckActiveDate And dActive > Now Then
            b.invalid = "Not Active Yet"
        ElseIf bCheckExpirationDate And dExpire <= Now Then
            b.invalid = "Expired"
        Else
            b.invalid = ""
        End If

        Return b
    End Function

    ''' <summary>
    ''' Group keys are ACCESS_GROUP_NUMBER:LOOP_ID, for example 4:2. GalaxyMapGroupReader,
    ''' GalaxyMapGroupUser and GalaxyMapGroupZone rebuild this same order to find group ids. The
    ''' name joins group and loop names with a spaced colon.
    ''' </summary>
    Private Function GalaxyMapGroup(ByVal drGalaxyGroup As DataRow) As Models.GroupData
        Dim tz As New Models.GroupData
        tz.external_id = GetRowData(drGalaxyGroup, "ACCESS_GROUP_NUMBER") & ":" & GetRowData(drGalaxyGroup, "LOOP_ID")
        tz.name = GetRowData(drGalaxyGroup, "NAME") & " : " & GetRowData(drGalaxyGroup, "LOOP_NAME")
        Return tz
    End Function

    Private Function GalaxyMapReader(ByVal drGalaxyReader As DataRow) As Models.ReaderData
        Dim rd As New Models.ReaderData
        rd.external_id = GetRowData(drGalaxyReader, "READER_ID")
        rd.name = GetRowData(drGalaxyReader, "READER_NAME")
        Return rd
    End Function

    ''' <summary>
    ''' Zone keys put the loop first, LOOP_ID:AREA_NUMBER (for example 2:9), the reverse of group
    ''' keys; GalaxyMapGroupZone and GalaxyMapUserLastZone build the same form. Only an area named
    ''' exactly ** OUT ** is flagged as outside.
    ''' </summary>
    Private Function GalaxyMapZone(ByVal drGalaxyZone As DataRow) As Models.ZoneData
        Dim z As New Models.ZoneData
        Dim sName As String = GetRowData(drGalaxyZone, "AREA_NAME")
        z.external_id = GetRowData(drGalaxyZone, "LOOP_ID") & ":" & GetRowData(drGalaxyZone, "AREA_NUMBER")
        z.name = GetRowData(drGalaxyZone, "LOOP_NAME") & " : " & sName
        If sName = "** OUT **" Then
            z.zone_outside = True
        Else
            z.zone_outside = False
        End If

        Return z
    End Function

    ''' <summary>
    ''' Time zone keys are LOOP_ID:SCHEDULE_NUMBER, which GalaxyMapTimeZoneInterval and
    ''' GalaxyMapGroupReader rebuild to find the local timezone id.
    ''' </summary>
    Private Function GalaxyMapTimeZone(ByVal drGalaxyTimeZone As DataRow) As Models.TimezoneData
        Dim tz As New Models.TimezoneData
        Dim sName As String = GetRowData(drGalaxyTimeZone, "NAME")
        tz.external_id = GetRowData(drGalaxyTimeZone, "LOOP_ID") & ":" & GetRowData(drGalaxyTimeZone, "SCHEDULE_NUMBER")
        tz.name = sName
        Return tz
    End Function

    ''' <summary>
    ''' Turns one schedule row into intervals for its local timezone. Schedule number 255 yields a
    ''' single all-day interval on every day; other schedules are read as one bit pattern per
    ''' weekday. Identical patterns are merged so GetBounds expands each distinct one once, and
    ''' every resulting interval is then flagged for each day sharing that pattern. If Monday and
    ''' Tuesday share a pattern, its intervals get both flags.
    ''' </summary>
    Private Function GalaxyMapTimeZoneInterval(ByVal drGalaxyTimeZone As DataRow, conn As System.Data.Common.DbConnection) As List(Of Models.TimezoneIntervalData)
        Dim tz_interval As New List(Of Models.TimezoneIntervalData)
        Dim scheduleNumber As String = GetRowData(drGalaxyTimeZone, "SCHEDULE_NUMBER")
        Dim timezoneExternal As String = GetRowData(drGalaxyTimeZone, "LOOP_ID") & ":" & scheduleNumber
        ' This lookup needs the timezone to be stored locally already, which is why
        ' UpdateTimeZones raises time zones before building intervals.
        Dim timezoneID As String = g_dbConn.GetIDFromField(GetExternalIDPrefix() & timezoneExternal, "timezones", "external_id", 1, False, conn, Nothing, False)
        If scheduleNumber = "255" Then
            Dim tz_i As New Models.TimezoneIntervalData
            tz_i.start_time = New Date(1, 1, 1, 0, 0, 0)
            tz_i.end_time = New Date(1, 1, 1, 23, 59, 59, 999)
            tz_i.sunday = True
            tz_i.monday = True
            tz_i.tuesday = True
            tz_i.wednesday = True
            tz_i.thursday = True
            tz_i.friday = True
            tz_i.saturday = True
            tz_i.timezone_id = timezoneID
            ' The ALWAYS prefix takes the place of a hex pattern, and the timezone key at the end
            ' keeps the id unique per schedule.
            tz_i.external_id = "ALWAYS" & ":" & 1 & ":" & timezoneExternal
            tz_i.external_data = "ALWAYS"

            tz_interval.Add(tz_i)
        Else
            'Sample bytes:   0000000011111111111111000000000000000000000000001111111111111100
            'Sample hex: 00 ff fc 00 00 03 ff ff 80
            Dim hexList As New List(Of String)

            'Get unique hex values from database
            Dim sun As String = ByteArrayToHexString(GetRowData(drGalaxyTimeZone, "SUNDAY"), False, -1L, -1L)
            ' An empty hex string is never expanded, and no interval can match it when days are
            ' flagged below.
            If Not String.IsNullOrEmpty(sun) AndAlso Not hexList.Contains(sun) Then
                hexList.Add(sun)
            End If

            Dim mon As String = ByteArrayToHexString(GetRowData(drGalaxyTimeZone, "MONDAY"), False, -1L, -1L)
            If Not String.IsNullOrEmpty(mon) AndAlso Not hexList.Contains(mon) Then
                hexList.Add(mon)
            End If

            Dim tue As String = ByteArrayToHexString(GetRowData(drGalaxyTimeZone, "TUESDAY"), False, -1L, -1L)
            If Not String.IsNullOrEmpty(tue) AndAlso Not hexList.Contains(tue) Then
                hexList.Add(tue)
            End If

            Dim wed As String = ByteArrayToHexString(GetRowData(drGalaxyTimeZone, "WEDNESDAY"), False, -1L, -1L)
            If Not String.IsNullOrEmpty(wed) AndAlso Not hexList.Contains(wed) Then
                hexList.Add(wed)
            End If

            Dim thu As String = ByteArrayToHexString(GetRowData(drGalaxyTimeZone, "THURSDAY"), False, -1L, -1L)
            If Not String.IsNullOrEmpty(thu) AndAlso Not hexList.Contains(thu) Then
                hexList.Add(thu)
            End If

            Dim fri As String = ByteArrayToHexString(GetRowData(drGalaxyTimeZone, "FRIDAY"), False, -1L, -1L)
            If Not String.IsNullOrEmpty(fri) AndAlso Not hexList.Contains(fri) Then
                hexList.Add(fri)
            End If

            Dim sat As String = ByteArrayToHexString(GetRowData(drGalaxyTimeZone, "SATURDAY"), False, -1L, -1L)
            If Not String.IsNullOrEmpty(sat) AndAlso Not hexList.Contains(sat) Then
                hexList.Add(sat)
            End If

            'Create time zone intervals from hex values
            For Each s As String In hexList
                Dim bounds As List(Of Models.TimezoneIntervalData) = GetBounds(s, timezoneExternal)
                If bounds IsNot Nothing AndAlso bounds.Count > 0 Then
                    tz_interval.AddRange(bounds)
                End If
            Next

            'Add day specifier
            For i As Integer = 0 To tz_interval.Count - 1
                If tz_interval(i).external_data = sun Then tz_interval(i).sunday = True
                If tz_interval(i).external_data = mon Then tz_interval(i).monday = True
                If tz_interval(i).external_data = tue Then tz_interval(i).tuesday = True
                If tz_interval(i).external_data = wed Then tz_interval(i).wednesday = True
                If tz_interval(i).external_data = thu Then tz_interval(i).thursday = True
                If tz_interval(i).external_data = fri Then tz_interval(i).friday = True
                If tz_interval(i).external_data = sat Then tz_interval(i).saturday = True
                tz_interval(i).timezone_id = timezoneID
            Next

        End If

        Return tz_interval
    End Function

    ''' <summary>
    ''' Converts a hex pattern to binary text and treats each character as a 15-minute slot counted
    ''' from midnight; each run of 1s becomes one interval. A run ends at the start of the next 0's
    ''' slot, or, if it reaches the end, one millisecond before the last slot ends. For 0110 that
    ''' gives 00:15 to 00:45; for 0011 it gives 00:30 to 00:59:59.999. The external ids are
    ''' pattern:n:timezone with n counting runs from 1.
    ''' </summary>
    Private Function GetBounds(shexstring As String, sTimeZoneExternal As String) As List(Of Models.TimezoneIntervalData)
        Dim TZIntList As New List(Of Models.TimezoneIntervalData)
        Dim strBin As String = HexStringToBinStr(shexstring)
        Dim bSundayFinished As Boolean = False
        Dim iArrayCounter As Integer = 0
        Dim iBoundsCounter As Integer = 0
        Dim dTime As New Date(1, 1, 1, 0, 0, 0)

        While bSundayFinished = False
            iBoundsCounter += 1
            Dim newTimeZoneInt As New Models.TimezoneIntervalData
            newTimeZoneInt.external_id = shexstring & ":" & iBoundsCounter & ":" & sTimeZoneExternal
            newTimeZoneInt.external_data = shexstring
            newTimeZoneInt.start_time = New Date(1, 1, 1, 0, 0, 0)
            newTimeZoneInt.end_time = New Date(1, 1, 1, 0, 0, 0)

            Dim flag As Boolean = False
            Dim newTimezoneFound As Boolean = True
            ' The inner loop stops on the 0 that closes a run without advancing. The next pass
            ' re-reads that slot with flag False and carries on scanning from there.
            While iArrayCounter <= strBin.Count - 1
                If (strBin(iArrayCounter) = "1") Then
                    If flag = False Then
                        newTimezoneFound = False
                        flag = True
                        newTimeZoneInt.start_time = dTime
                    End If
                ElseIf (strBin(iArrayCounter) = "0") Then
                    If flag = True Then
                        newTimeZoneInt.end_time = dTime
                        flag = False
                        Exit While
                    End If
                End If
                ' The outer loop ends only after the last character is visited. The final pass,
                ' which finds no new run, keeps newTimezoneFound True and adds nothing.
                If iArrayCounter = strBin.Count - 1 Then bSundayFinished = True
                dTime = dTime.AddMinutes(15)
                iArrayCounter += 1
            End While

            If flag = True Then
                newTimeZoneInt.end_time = dTime.AddMilliseconds(-1)
            End If

            If newTimezoneFound = False Then
                TZIntList.Add(newTimeZoneInt)
            End If
        End While

        Return TZIntList
    End Function

    ''' <summary>
    ''' Builds a group-reader link keyed group:loop:reader and resolves the local group, reader and
    ''' timezone ids. A missing group or reader returns Nothing so the caller drops the link, while
    ''' the timezone id is stored as the lookup returns it. The row arrives as Object, so field
    ''' access is late-bound.
    ''' </summary>
    Public Function GalaxyMapGroupReader(ByVal drGalaxyGroupUser As Object, conn As Data.Common.DbConnection, trans As Data.Common.DbTransaction) As Models.GroupReaderData

        Dim gr As New Models.GroupReaderData
        Dim group As String = GetRowData(drGalaxyGroupUser, "ACCESS_GROUP_NUMBER")
        Dim loop_id As String = GetRowData(drGalaxyGroupUser, "ACCESS_GROUP_LOOP_ID")
        Dim groupLoopStr As String = group & ":" & loop_id

        gr.external_id = groupLoopStr & ":" & drGalaxyGroupUser("READER_ID")

        Dim schedNum As String = GetRowData(drGalaxyGroupUser, "SCHEDULE_NUMBER")
        ' The schedule is resolved with the access group's loop id, matching the
        ' LOOP_ID:SCHEDULE_NUMBER timezone key.
        gr.timezone_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & loop_id & ":" & schedNum, "timezones", "external_id", 1, False, conn, Nothing, False)

        Dim iGroupID As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & groupLoopStr, "groups", "external_id", -1, True, conn, trans, False)
        If (iGroupID = -1) Then
            Return Nothing
        Else
            gr.group_id = iGroupID
        End If

        Dim iReaderId As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & drGalaxyGroupUser("READER_ID"), "readers", "external_id", -1, True, conn, trans, False)
        If (iReaderId = -1) Then
            Return Nothing
        Else
            gr.reader_id = iReaderId
        End If

        Return gr
    End Function

    ''' <summary>
    ''' Links a cardholder to an access group, keyed group:loop:employee, with the link row's
    ''' LAST_MODIFIED_DT stored as epoch seconds. Both ids are looked up before either is checked,
    ''' and -1 for either returns Nothing.
    ''' </summary>
    Public Function GalaxyMapGroupUser(ByVal drGalaxyGroupUser As Object, conn As Data.Common.DbConnection, trans As Data.Common.DbTransaction) As Models.GroupUserData
        Dim group As String = GetRowData(drGalaxyGroupUser, "ACCESS_GROUP_NUMBER")
        Dim loop_id As String = GetRowData(drGalaxyGroupUser, "LOOP_ID")
        Dim groupLoopStr As String = group & ":" & loop_id

        Dim cu As New Models.GroupUserData
        cu.external_id = groupLoopStr & ":" & drGalaxyGroupUser("EMPLOYEE_ID")

        Dim dtModif As Date = GetRowData(drGalaxyGroupUser, "LAST_MODIFIED_DT")
        cu.external_data = (dtModif - dt1970).TotalSeconds

        Dim group_id As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & groupLoopStr, "groups", "external_id", -1, True, conn, trans, False)
        cu.group_id = group_id

        Dim user_id As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & drGalaxyGroupUser("EMPLOYEE_ID").ToString, "users", "external_id", -1, True, conn, trans, False)
        cu.user_id = user_id

        If (group_id = -1) Then
            Return Nothing
        End If

        If (user_id = -1) Then
            Return Nothing
        End If

        Return cu
    End Function

    ''' <summary>
    ''' Links an access group to an area. The group is found by
    ''' ACCESS_GROUP_NUMBER:ACCESS_GROUP_LOOP_ID and the zone by
    ''' WHOS_IN_AREA_LOOP_ID:WHOS_IN_AREA_NUMBER. The link's own external id combines the group
    ''' number and loop with the area number only.
    ''' </summary>
    Public Function GalaxyMapGroupZone(ByVal queryobj As Object, conn As Data.Common.DbConnection, trans As Data.Common.DbTransaction) As Models.GroupZoneData

        Dim gc As New Models.GroupZoneData
        gc.external_id = queryobj("ACCESS_GROUP_NUMBER") & ":" & queryobj("ACCESS_GROUP_LOOP_ID") & ":" & GetRowData(queryobj, "WHOS_IN_AREA_NUMBER")
        Dim group_id As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & queryobj("ACCESS_GROUP_NUMBER") & ":" & queryobj("ACCESS_GROUP_LOOP_ID"), "groups", "external_id", -1, True, conn, trans, False)
        gc.group_id = group_id

        Dim zone_id As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & GetRowData(queryobj, "WHOS_IN_AREA_LOOP_ID") & ":" & GetRowData(queryobj, "WHOS_IN_AREA_NUMBER"), "zones", "external_id", -1, True, conn, trans, False)
        gc.zone_id = zone_id

        If (group_id = -1) Then
            Return Nothing
        End If

        If (zone_id = -1) Then
            Return Nothing
        End If

        Return gc
    End Function

    ''' <summary>
    ''' Returns a last-zone update for one cardholder only when the remote last access is newer than
    ''' the user's stored current_zone_timestamp. The remote time is converted to UTC and its kind
    ''' cleared, so it compares with the stored value as a plain time. With 10:00 stored, a remote
    ''' access at 10:05 UTC is returned and one at 10:00 is dropped.
    ''' </summary>
    Private Function GalaxyMapUserLastZone(ByVal dtGalaxyCardholderLastAccess As DataRow, conn As Data.Common.DbConnection, trans As Data.Common.DbTransaction) As Models.UserLastZoneData
        Dim curZoneData As New Models.UserLastZoneData
        curZoneData.external_id = GetExternalIDPrefix() & GetRowData(dtGalaxyCardholderLastAccess, "EMPLOYEE_ID")

        Dim lastTimeVal As Object = g_dbConn.GetFieldFromDB("users",
                                                                  "external_id='" & Replace(curZoneData.external_id, "'", "''") & "'",
                                                                  g_dbConn.ConnectionString, "current_zone_timestamp", Nothing, conn, trans)

        Dim dNew As DateTime = New Date(1970, 1, 1)
        ' A user with no stored timestamp is compared against the 1970 base, so any recorded
        ' access passes.
        If Not lastTimeVal Is Nothing Then dNew = DateTime.Parse(lastTimeVal)

        ' Without DT_LAST_ACCESS both timestamps become the 1970 base, which is never newer than
        ' dNew, so such rows are dropped below.
        If GetRowData(dtGalaxyCardholderLastAccess, "DT_LAST_ACCESS") Is Nothing Then
            curZoneData.current_zone_timestamp = New Date(1970, 1, 1)
            curZoneData.last_seen_timestamp = New Date(1970, 1, 1)
        Else
            Dim tempcheck As Object = GetRowData(dtGalaxyCardholderLastAccess, "DT_LAST_ACCESS")
            Dim galaxyNew As DateTime
            If Not tempcheck Is Nothing Then
                galaxyNew = CDate(tempcheck)
            End If
            galaxyNew = galaxyNew.ToUniversalTime
            galaxyNew = DateTime.SpecifyKind(galaxyNew, DateTimeKind.Unspecified)

            curZoneData.current_zone_timestamp = galaxyNew
            curZoneData.last_seen_timestamp = galaxyNew
        End If

        If dNew >= curZoneData.current_zone_timestamp Then
            Return Nothing
        End If

        Dim lastzoneloopid As String = GetRowData(dtGalaxyCardholderLastAccess, "AREA_LOOP_ID")
        Dim lastzonenumber As String = GetRowData(dtGalaxyCardholderLastAccess, "AREA_NUMBER")
        ' A missing area loop or number returns Nothing. A zone that is not stored locally still
        ' passes, with current_zone_id set to whatever the lookup returned.
        If (lastzoneloopid Is Nothing) Then Return Nothing
        If (lastzonenumber Is Nothing) Then Return Nothing
        Dim lastzoneList As String = lastzoneloopid & ":" & lastzonenumber

        Dim currentzone As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & lastzoneList, "zones", "external_id", -1, True, conn, trans, False)
        curZoneData.current_zone_id = currentzone

        Return curZoneData
    End Function

    ''' <summary>
    ''' Reads a column defensively: a missing column, a DBNull value or any exception all return
    ''' Nothing, so the mappers test for Nothing instead of DBNull. Code that indexes a row directly
    ''' gets none of this handling.
    ''' </summary>
    Private Function GetRowData(ByVal dr As DataRow, ByVal sField As String) As Object
        Try
            If dr.Table.Columns.Contains(sField) Then
                If dr(sField) Is DBNull.Value Then Return Nothing
                Return dr(sField)
            Else
                Return Nothing
            End If
        Catch e As Exception
            Return Nothing
        End Try
    End Function

End Class
