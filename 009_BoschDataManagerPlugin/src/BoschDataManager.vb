' Connects the host's data-manager framework to an external access-control database reached
' through the System.Data.SqlClient provider. SetSettings loads the connection string and options,
' then calls TestBoschConnection, which builds the cDb that AddActivity later uses. AddActivity
' reads the user, badge and door of a host activity from the host database and writes them as one
' event through a stored procedure. Table synchronisation runs on a BoschSyncClass worker built by
' StartWatchingTables. The Update methods only set request flags on that worker under
' m_SyncClassLock, and the worker's events are relayed to base-class raise methods until
' StopWatchingTables detaches them.
Imports System.Data.Common
Imports System.Windows.Forms
Imports DataManagerBase
Imports DataManagerBase.modDataManagerEnums
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.modGeneral
Imports Ralvaria.Utilities.cDb
Imports System.Data.SqlClient

Public Class BoschDataManager
    Inherits cBaseDataManager

    Private m_DatabaseConnString As String
    ''' <summary>
    ''' Provider wrapper for the external database. It is assigned only in TestBoschConnection, so
    ''' AddActivity depends on SetSettings or UpdateActivities having called that first.
    ''' </summary>
    Private m_BoschConn As cDb = Nothing
    Private m_server As String = ""
    Private m_username As String = ""
    Private m_password As String = ""
    Private m_bUseDbConn As Boolean = False
    Private m_bUseCardCode As Boolean = False
    Private m_bTrimCard As Boolean = False
    Private m_sLastTimestampFormat As String = "yyyy-MM-dd HH:mm:ss"
    Private m_sPictureURL As String = "http://images.example/mgt/AccessEngine/CardholderImages/"
    Private m_iMinNumHours As Integer = 4
    ''' <summary>
    ''' When True, UpdateActivities also asks the sync worker for an activity sync.
    ''' </summary>
    Private m_bUpdateUserLastZone As Boolean = False
    Private m_lLastEvent As Long = 0
    Private m_sMyIP As String = "10.10.32.38"
    Private m_sMusterReaderIdentifier As String = "muster"
    Private m_bMusterReaderIdentifierStartsWith As Boolean = False
    Private AllEngineLock As New Object
    Private Engine As AccessEngine = Nothing
    ''' <summary>
    ''' Background sync worker; it exists only between StartWatchingTables and StopWatchingTables.
    ''' </summary>
    Private m_SyncClass As BoschSyncClass = Nothing
    ''' <summary>
    ''' Guards creation of m_SyncClass and every write of a request flag or settings to it, so no
    ''' request lands on a half-built worker.
    ''' </summary>
    Private m_SyncClassLock As New Object
    Private m_bWatching As Boolean = False

    ''' <summary>
    ''' Column ordinals of a person record, from PERSID = 0 upward in the listed order; inserting or
    ''' reordering members shifts every later ordinal.
    ''' </summary>
    Private Enum USERQUERYCOLUMNS
        PERSID
        PERSNO
        PERSCODE
        PERSCLASS
        RANKCODE
        LASTNAME
        FIRSTNAME
        DATEOFBIRTH
        SEX
        STREETHOUSENO
        ZIPCODE
        CITY
        PHONEPRIVATE
        COMPANYID
        DATELASTCARD
        STATUS
        DATECREATED
        DATEUPDATED
        DATEDELETED
        REVISER
        DOMAIN
        SUBDOMAIN
        MAIDENNAME
        GRADE
        MARITALSTATUS
        ARISTOCRAY
        NATIONALITY
        COUNTRY
        ACTIVITY
        REASONSTAY
        REASONACTIVITY
        ATTENDANT
        DEPARTMATTEND
        REMARK
        RESEARCH
        IDTYPE
        IDNUMBER
        IDVALIDUNTILL
        RESERVE1
        RESERVE2
        RESERVE3
        RESERVE4
        RESERVE5
        EMAIL
        LAYOUT
        DAR
        SIZEOFPERS
        CITYOFBIRTH
        FIRSTREGISTRATION
        PHONEMOBILE
        PHONEOFFICE
        PHONEOTHER
        FAXPRIVATE
        FAXOFFICE
        WEBPAGEURL
        DEPARTMENT
        COSTCENTRE
        CENTRALOFFICE
        JOB
        RESERVE6
        RESERVE7
        RESERVE8
        RESERVE9
        RESERVE10
        CLIENTID
        PERSCLASSID
        GLOBALLYADMINISTERED
        ADDITIONALLASTNAME
        NUMBERPLATE
    End Enum

    ''' <summary>
    ''' Tells the base framework which kind of data manager this plugin is.
    ''' </summary>
    Public Overrides Function GetDataManagerType() As DATAMANAGER_TYPE
        Return DATAMANAGER_TYPE.BOSCH_ACE
    End Function

    ''' <summary>
    ''' The sync worker reports status, so this always returns True and only fills sErr with that
    ''' note.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        sErr = "This is implemented by the background class."
        Return True
    End Function

    ''' <summary>
    ''' Proves the external database is reachable by opening and closing a throwaway connection;
    ''' returns False with the exception text in sErr if opening fails.
    ''' </summary>
    Public Function TestBoschConnection(Optional ByRef sErr As String = "") As Boolean
        Dim retval As Boolean = True
        ' Each call replaces m_BoschConn with a fresh cDb built from the current connection
        ' string, so later settings changes take effect on the next test.
        m_BoschConn = New cDb(m_DatabaseConnString, "System.Data.SqlClient")
        Dim conn As DbConnection = Nothing
        Try
            conn = m_BoschConn.CreateDbConnection(sErr)
            ' If CreateDbConnection returns Nothing, this line throws; the Catch turns that into a
            ' False result like any other connection failure.
            conn.Open()
        Catch Ex As Exception
            sErr = "Failed to connect to database: " & vbNewLine & Ex.Message
            retval = False
        Finally
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn = Nothing
            End If
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' Returns the table that the base SetSettings stored.
    ''' </summary>
    Public Overrides Function GetSettings() As System.Collections.Hashtable
        Return m_htSettings
    End Function

    Public Overrides Sub SetSettings(ByVal ht As System.Collections.Hashtable, ByVal dbConn As cDb)

        ' The base call must run first because every lookup below reads m_htSettings, not ht.
        MyBase.SetSettings(ht, dbConn)

        If m_htSettings.ContainsKey("DbConnectionString") Then
            m_DatabaseConnString = CType(m_htSettings("DbConnectionString"), String)
        End If

        ' The password is inserted between single quotes, so a connection string must contain the
        ' literal "@Password" where the value belongs.
        If m_htSettings.ContainsKey("ConnStringPassword") Then

            m_DatabaseConnString = m_DatabaseConnString.Replace("@Password", "'" & m_htSettings("ConnStringPassword") & "'")
        End If

        If m_htSettings.ContainsKey("server") Then
            m_server = CType(m_htSettings("server"), String)
        End If
        If m_htSettings.ContainsKey("username") Then
            m_username = CType(m_htSettings("username"), String)
        End If
        If m_htSettings.ContainsKey("password") Then
            m_password = CType(m_htSettings("password"), String)
        End If

        If m_htSettings.ContainsKey("update_user_last_zone") Then
            m_bUpdateUserLastZone = CType(m_htSettings("update_user_last_zone"), Boolean)
        End If

        ' A running worker gets the new settings at once; before StartWatchingTables it is Nothing
        ' and gets the settings when it is built.
        SyncLock m_SyncClassLock
            If m_SyncClass IsNot Nothing Then
                m_SyncClass.SetSettings(ht)
            End If
        End SyncLock

        Dim sErr As String = ""
        ' The result is discarded; the call is made so that m_BoschConn is rebuilt from the new
        ' connection string.
        TestBoschConnection(sErr)
    End Sub

    ''' <summary>
    ''' Passes the current settings table and the host connection to the setup form, with verbose
    ''' log entries around it, and returns the form's dialog result.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As DialogResult
        RaiseLoggedEvent("Begin ShowSettingsForm", Logging.LOG_TYPE.VERBOSE)
        Dim frmSettings As New frmBoschDataManager
        Dim ret As DialogResult = frmSettings.ShowBoschDataSetup(m_htSettings, g_dbConn)
        RaiseLoggedEvent("End ShowSettingsForm", Logging.LOG_TYPE.VERBOSE)
        Return ret
    End Function

    ''' <summary>
    ''' Activity sync and the direct push are independent. The first needs m_bUpdateUserLastZone and
    ''' a running worker; the second needs m_bActivitiesToDM and a connection test that succeeds.
    ''' The method always returns True.
    ''' </summary>
    Public Overrides Function UpdateActivities(ByVal sender As Object) As Boolean
        If m_bUpdateUserLastZone Then
            SyncLock m_SyncClassLock
                m_SyncClass.ActivitySyncRequested = True
            End SyncLock
        End If

        If m_bActivitiesToDM Then
            Dim sErr As String = ""
            ' Besides validating, this recreates m_BoschConn, which AddActivity uses while the
            ' activities are sent.
            If TestBoschConnection(sErr) Then
                RaiseLoggedEvent("Bosch Connection String is Valid. Sending activities.", Logging.LOG_TYPE.VERBOSE)
                SendXPressEntryActivitiesToDM(sender)
            Else
                RaiseLoggedEvent("Invalid connection string: " & sErr, Logging.LOG_TYPE.ERROR)
            End If
        End If
        RaiseLoggedEvent("Sent Command to Update Activities", Logging.LOG_TYPE.VERBOSE)
        Return True
    End Function

    '***************************************************************************************************************
    ' Purpose: This function is used to write a Activity record to datamanager.
    ' Inputs:   ByVal obj As ActivityData
    '           dbConnection
    '           dbTransaction
    ' Outputs:  RetVal  Activity_result
    '***************************************************************************************************************
    Public Overrides Function AddActivity(ByVal obj As ActivityData, ByVal sender As Object, ByRef sErr As String, Optional ByVal conn As System.Data.Common.DbConnection = Nothing, Optional ByVal trans As System.Data.Common.DbTransaction = Nothing) As ACTIVITY_RESULT
        ' Returns ErrorGeneric when a host query fails, IgnoredRetry when the user, badge or door
        ' is not found or the badge number is empty, ErrorRetry when the external connection
        ' cannot be made, and Success only when the procedure reports affected rows.
        RaiseLoggedEvent("Begin AddActivity", Logging.LOG_TYPE.VERBOSE)
        Dim eRetVal As ACTIVITY_RESULT

        Dim Idx As Integer
        Dim eReturn As ACTIVITY_RESULT = ACTIVITY_RESULT.Failed
        Dim sPersId As String = ""
        Dim sFirstName As String = ""
        Dim sLastName As String = ""
        Dim sCardID As String = ""
        Dim sBadgeNo As String = ""
        Dim sCustomCode As String = ""
        Dim sReaderName As String = ""
        Dim sAreaID As String = ""
        Dim sAreaName As String = ""
        Dim sAreaOldName As String = ""
        ' Device address template; for example, reader name "Lobby In" gives
        ' "AccessEngine.Devices.Lobby In.Event".
        Dim sAddress As String = "AccessEngine.Devices.{0}.Event"
        Dim sTimezone As String = "(GMT{0}{1}:{2})"

        Dim iPassed As Integer = 0
        Dim iKnown As Integer = 0

        ' A granted entry counts as passed and known (1/1). A denial with a user id above 0 is
        ' 0/1, and a denial with user id 0 is 0/0.
        If obj.entry_granted Then
            iPassed = 1
            iKnown = 1
        Else
            iPassed = 0
            If obj.user_id > 0 Then
                iKnown = 1
            End If
        End If

        ' Builds a "(GMT±hh:mm)" label for the local offset. ts is UTC minus local, so its sign is
        ' the reverse of the offset.
        Dim ltime As DateTime = Date.Now()
        Dim ts As TimeSpan = ltime.ToUniversalTime - ltime
        ' For UTC+2, ts.Hours is -2, giving "+", "02" and "00", so "(GMT+02:00)". For UTC-5 the
        ' label is "(GMT-05:00)", and zero offset gives "(GMT-00:00)". A zero minute part gives
        ' "00" and any other gives "30".
        sTimezone = String.Format(sTimezone, IIf(ts.Hours >= 0, "-", "+"), IIf(Math.Abs(ts.Hours) < 10, "0" & Math.Abs(ts.Hours), Math.Abs(ts.Hours)), IIf(ts.Minutes = 0, "00", "30"))

        Dim Sql As String
        ' Joins the activity's user to the badge with the activity's badge id; the WHERE on b.id
        ' means a user without that badge returns no rows.
        Sql = "SELECT u.first_name, u.last_name, u.external_id as user_external, b.external_id as badge_external, b.badge_no, b.facility_code " & _
              "FROM users u " & _
              "LEFT JOIN badges b ON b.user_id = u.id " & _
              "WHERE u.id = " & obj.user_id & " AND b.id = " & obj.badge_id
        Dim dt As DataTable = g_dbConn.GetDataTableBySQL(Sql, conn, trans, sErr)
        If dt Is Nothing Then
            Return ACTIVITY_RESULT.ErrorGeneric
        End If
        If dt.Rows.Count < 1 Then
            sErr = "Failed to get user and / or badge from Activity. User id-" & obj.user_id & ". Exiting Activity Push."
            Return ACTIVITY_RESULT.IgnoredRetry
        Else
            ' External ids pass through RemoveDMPrefix before being sent; names go as stored, with
            ' NULL becoming an empty string.
            sPersId = RemoveDMPrefix(NullToString(dt.Rows(0)("user_external"), ""))
            sFirstName = NullToString(dt.Rows(0)("first_name"), "")
            sLastName = NullToString(dt.Rows(0)("last_name"), "")
            sCardID = RemoveDMPrefix(NullToString(dt.Rows(0)("badge_external"), ""))
            sBadgeNo = NullToString(dt.Rows(0)("badge_no"), "")
            sCustomCode = NullToString(dt.Rows(0)("facility_code"), "")
            ' Left-pads with zeros to a fixed width: badge "12345" becomes "000000012345" (12
            ' characters) and facility code "7" becomes "000007" (6 characters). Longer values are
            ' left unchanged.
            While sBadgeNo.Length < 12
                sBadgeNo = "0" & sBadgeNo
            End While
            While sCustomCode.Length < 6
                sCustomCode = "0" & sCustomCode
            End While
        End If

        If String.IsNullOrEmpty(obj.badge_no) Then 'Check if badge number is empty
            sErr = "Empty Badge Number In AddActivity"
            Return ACTIVITY_RESULT.IgnoredRetry
        End If
        Dim sSql As String
        ' Reader and area details are filled only when the activity has an end zone; otherwise
        ' they stay empty and the address becomes "AccessEngine.Devices..Event".
        If obj.zone_end_id > 0 Then
            'Get Zone Data from zone_end_id
            sSql = "SELECT d.*, r1.name as reader_1_name, r1.external_id as reader_1_external, r2.name as reader_2_name, r2.external_id as reader_2_external, z1.name as zone_1_name, z1.external_id as zone_1_external, z2.name as zone_2_name, z2.external_id as zone_2_external from doors d " & _
                   "LEFT JOIN zones z1 ON z1.id = d.zone_1_id " & _
                   "LEFT JOIN zones z2 ON z2.id = d.zone_2_id " & _
                   "LEFT JOIN readers r1 ON r1.id = d.external_entry_reader_id " & _
                   "LEFT JOIN readers r2 ON r2.id = d.external_exit_reader_id " & _
                   "where d.id=" & obj.door_id
            Dim dtZone As DataTable = g_dbConn.GetDataTableBySQL(sSql, conn, trans, sErr)
            If dtZone Is Nothing Then
                Return ACTIVITY_RESULT.ErrorGeneric
            End If
            If dtZone.Rows.Count < 1 Then
                sErr = "Failed to get door from Activity. Door id-" & obj.door_id & ". Exiting Activity Push."
                Return ACTIVITY_RESULT.IgnoredRetry
            Else
                ' If the end zone is the door's zone 2, the crossing was zone 1 to zone 2 through
                ' the entry reader. Otherwise it is treated as zone 2 to zone 1 through the exit
                ' reader. The new area is the end zone, and the other zone becomes the old area
                ' name.
                If NullToInteger(dtZone.Rows(0)("zone_2_id"), -1) = obj.zone_end_id Then
                    NullToString(dtZone.Rows(0)("reader_1_external"), "")
                    sReaderName = NullToString(dtZone.Rows(0)("reader_1_name"), "")
                    sAreaID = RemoveDMPrefix(NullToString(dtZone.Rows(0)("zone_2_external"), ""))
                    sAreaName = NullToString(dtZone.Rows(0)("zone_2_name"), "")
                    sAreaOldName = NullToString(dtZone.Rows(0)("zone_1_name"), "")
                Else
                    NullToString(dtZone.Rows(0)("reader_2_external"), "")
                    sReaderName = NullToString(dtZone.Rows(0)("reader_2_name"), "")
                    sAreaID = RemoveDMPrefix(NullToString(dtZone.Rows(0)("zone_1_external"), ""))
                    sAreaName = NullToString(dtZone.Rows(0)("zone_1_name"), "")
                    sAreaOldName = NullToString(dtZone.Rows(0)("zone_2_name"), "")
                End If
            End If
        End If

        sAddress = String.Format(sAddress, sReaderName)

        ' A separate connection to the external database is opened for each activity and closed
        ' after the procedure runs.
        Dim bconn As DbConnection = m_BoschConn.CreateDbConnection(sErr)
        If bconn Is Nothing Then
            Return ACTIVITY_RESULT.ErrorRetry
        End If
        Try
            bconn.Open()
        Catch Ex As Exception
            sErr = "Failed to open Bosch DB Connection."
            Return ACTIVITY_RESULT.ErrorRetry
        End Try
        ' Stored procedure in the external event-log database; parameters are matched by name, so
        ' each name must match the procedure's signature.
        Dim sFunctionName As String = "[BISEventLog].[dbo].[Ralvaria_insertEvent]"
        Dim dbParamList As New List(Of DbParameter)
        dbParamList.Add(m_BoschConn.NewDbParameter("@addressIN", DbType.String, sAddress))
        dbParamList.Add(m_BoschConn.NewDbParameter("@accessGranted", DbType.Int32, iPassed))
        dbParamList.Add(m_BoschConn.NewDbParameter("@userKnown", DbType.String, iKnown))
        dbParamList.Add(m_BoschConn.NewDbParameter("@operatorNameIN", DbType.String, ""))
        dbParamList.Add(m_BoschConn.NewDbParameter("@eventIdIN", DbType.String, Idx))
        ' The activity time is converted to local time so it agrees with the local-offset label
        ' sent in @tzNAMEIN.
        dbParamList.Add(m_BoschConn.NewDbParameter("@opcEventCreationTimeIN", DbType.String, obj.timestamp.ToLocalTime))
        dbParamList.Add(m_BoschConn.NewDbParameter("@detectorTypeNameIN", DbType.String, "READER"))
        dbParamList.Add(m_BoschConn.NewDbParameter("@firstnameIN", DbType.String, sFirstName))
        dbParamList.Add(m_BoschConn.NewDbParameter("@lastnameIN", DbType.String, sLastName))
        dbParamList.Add(m_BoschConn.NewDbParameter("@cardIdIN", DbType.String, sCardID))
        dbParamList.Add(m_BoschConn.NewDbParameter("@persIdIN", DbType.String, sPersId))
        dbParamList.Add(m_BoschConn.NewDbParameter("@cardNoIN", DbType.String, sBadgeNo))
        dbParamList.Add(m_BoschConn.NewDbParameter("@readerNameIN", DbType.String, sReaderName))
        dbParamList.Add(m_BoschConn.NewDbParameter("@areaNameIN", DbType.String, sAreaName))
        dbParamList.Add(m_BoschConn.NewDbParameter("@areaIDIN", DbType.String, sAreaID))
        dbParamList.Add(m_BoschConn.NewDbParameter("@areaOldNameIN", DbType.String, sAreaOldName))
        dbParamList.Add(m_BoschConn.NewDbParameter("@customCodeIN", DbType.String, sCustomCode))
        dbParamList.Add(m_BoschConn.NewDbParameter("@cardVersionIN", DbType.String, "00"))
        dbParamList.Add(m_BoschConn.NewDbParameter("@devTypeIN", DbType.String, "READER"))
        dbParamList.Add(m_BoschConn.NewDbParameter("@ortsfadIN", DbType.String, "BIS.Detectors without location"))
        dbParamList.Add(m_BoschConn.NewDbParameter("@tzNAMEIN", DbType.String, sTimezone))
        dbParamList.Add(m_BoschConn.NewDbParameter("@userChangeIN", DbType.String, ""))
        Dim command As DbCommand = m_BoschConn.NewDbCommand(sFunctionName, bconn)
        For Each pm In dbParamList
            command.Parameters.Add(pm)
        Next
        ' The command type must be StoredProcedure so that sFunctionName is run as a procedure
        ' name rather than SQL text.
        command.CommandType = CommandType.StoredProcedure
        ' Starts at -1 so that an exception in ExecuteNonQuery leaves a non-positive count and the
        ' outcome below is Failed, with sErr holding the exception text.
        Dim RowsAffected As Long = -1
        Try
            RowsAffected = command.ExecuteNonQuery()
        Catch Ex As Exception
            eRetVal = ACTIVITY_RESULT.Failed
            sErr = GetExceptionText(Ex, 25)
        End Try
        ' Reached after success and after a caught failure, so the per-call connection is always
        ' closed here.
        bconn.Close()

        ' Only a positive affected-row count is success; if the procedure affects no rows the
        ' outcome is Failed even without an exception.
        If RowsAffected > 0 Then
            eRetVal = ACTIVITY_RESULT.Success
            RaiseLoggedEvent("Event Sent: " & Idx, Logging.LOG_TYPE.DEBUG)
        Else
            eRetVal = ACTIVITY_RESULT.Failed
            RaiseLoggedEvent("Failed to send event: " & sErr, Logging.LOG_TYPE.ERROR)
        End If

        RaiseLoggedEvent("End AddActivity", Logging.LOG_TYPE.VERBOSE)
        AddActivity = eRetVal

    End Function

    ''' <summary>
    ''' Only requests work; the worker thread does the partial sync. StartWatchingTables must have
    ''' run, because m_SyncClass is dereferenced directly.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(ByVal sender As Object) As Boolean

        SyncLock m_SyncClassLock
            m_SyncClass.PartialSyncRequested = True
        End SyncLock
        RaiseLoggedEvent("Sent Command to update partial tables", Logging.LOG_TYPE.VERBOSE)
        Return True
    End Function

    ''' <summary>
    ''' Same pattern as UpdatePartialTables, but sets the full-sync flag; the return value does not
    ''' show whether a sync happened.
    ''' </summary>
    Public Overrides Function UpdateTables(ByVal sender As Object) As Boolean
        SyncLock m_SyncClassLock
            m_SyncClass.FullSyncRequested = True
        End SyncLock
        RaiseLoggedEvent("Sent Command to update tables", Logging.LOG_TYPE.VERBOSE)
        Return True
    End Function

    ''' <summary>
    ''' The base setup runs first. The worker is then built, wired and started inside the lock, so a
    ''' concurrent Update request cannot see it before its handlers are attached.
    ''' </summary>
    Public Overrides Sub StartWatchingTables()
        MyBase.StartWatchingTables()

        SyncLock m_SyncClassLock
            ' The worker receives the settings, both activity-direction flags, the host connection
            ' and three callbacks. Two find deleted records and deleted child records, both called
            ' with True and no connection. The third maps a table's rows by external_id.
            m_SyncClass = New BoschSyncClass(m_htSettings, m_bActivitiesToDM, m_bActivitiesFromDM,
                                              Function(sTableName As String, oBaseData As List(Of BaseData)) GetDeletedRecords(sTableName, oBaseData, True, Nothing),
                                              Function(sTableName As String,
                                                       oBaseData As List(Of BaseData),
                                                       oBaseDataParent As List(Of BaseData),
                                                       ColumnName As String,
                                                       bDeleteChildren As Boolean) GetChildDeletedRecords(sTableName, oBaseData, oBaseDataParent, ColumnName, bDeleteChildren, True, Nothing),
                                              Function(tablename As String) GetTableMappingsIntoHashTable(tablename, "external_id", False, Nothing, Nothing),
                                              g_dbConn
                                             )
            AddHandler m_SyncClass.RaiseActivitiesAddedEvent, AddressOf RaiseActivitiesAdded
            AddHandler m_SyncClass.RaiseBadgesUpdatedEvent, AddressOf RaiseBadgesUpdated
            AddHandler m_SyncClass.RaiseBadgesRemovedEvent, AddressOf RaiseBadgesRemoved
            AddHandler m_SyncClass.RaiseCompaniesUpdatedEvent, AddressOf RaiseCompaniesUpdated
            AddHandler m_SyncClass.RaiseCompaniesRemovedEvent, AddressOf RaiseCompaniesRemoved
            AddHandler m_SyncClass.RaiseDoorsUpdatedEvent, AddressOf RaiseDoorsUpdated
            AddHandler m_SyncClass.RaiseDoorsRemovedEvent, AddressOf RaiseDoorsRemoved
            AddHandler m_SyncClass.RaiseGroupsReadersUpdatedEvent, AddressOf RaiseGroupsReadersUpdated
            AddHandler m_SyncClass.RaiseGroupsReadersRemovedEvent, AddressOf RaiseGroupsReadersRemoved
            AddHandler m_SyncClass.RaiseGroupsUpdatedEvent, AddressOf RaiseGroupsUpdated
            AddHandler m_SyncClass.RaiseGroupsRemovedEvent, AddressOf RaiseGroupsRemoved
            AddHandler m_SyncClass.RaiseGroupsUsersUpdatedEvent, AddressOf RaiseGroupsUsersUpdated
            AddHandler m_SyncClass.RaiseGroupsUsersRemovedEvent, AddressOf RaiseGroupsUsersRemoved

            AddHandler m_SyncClass.RaiseloggedEventEvent, AddressOf RaiseLoggedEvent
            AddHandler m_SyncClass.RaisePicturesUpdatedEvent, AddressOf RaisePicturesUpdated
            AddHandler m_SyncClass.RaiseReadersUpdatedEvent, AddressOf RaiseReadersUpdated
            AddHandler m_SyncClass.RaiseReadersRemovedEvent, AddressOf RaiseReadersRemoved
            AddHandler m_SyncClass.RaiseSendActivitiesdEvent, AddressOf SendXPressEntryActivitiesToDM
            AddHandler m_SyncClass.RaiseTableStateChangedFromDataManagerEvent, AddressOf RaiseTableStateChangedFromDataManager

            AddHandler m_SyncClass.RaiseTimezoneIntervalsUpdatedEvent, AddressOf RaiseTimezoneIntervalsUpdated
            AddHandler m_SyncClass.RaiseTimezoneIntervalsRemovedEvent, AddressOf RaiseTimezoneIntervalsRemoved
            AddHandler m_SyncClass.RaiseTimezonesUpdatedEvent, AddressOf RaiseTimezonesUpdated
            AddHandler m_SyncClass.RaiseTimezonesRemovedEvent, AddressOf RaiseTimezonesRemoved
            AddHandler m_SyncClass.RaiseHolidaysUpdatedEvent, AddressOf RaiseHolidaysUpdated
            AddHandler m_SyncClass.RaiseHolidaysRemovedEvent, AddressOf RaiseHolidaysRemoved
            ' Helper methods adapt the worker's one-argument events to base methods that take a second
            ' argument.
            AddHandler m_SyncClass.RaiseUsersLastZoneUpdatedEvent, AddressOf OnSyncUsersLastZoneUpdated
            AddHandler m_SyncClass.RaiseUsersUpdatedEvent, AddressOf OnSyncUsersUpdated
            AddHandler m_SyncClass.RaiseUsersRemovedEvent, AddressOf RaiseUsersRemoved
            AddHandler m_SyncClass.RaiseZonesUpdatedEvent, AddressOf RaiseZonesUpdated
            AddHandler m_SyncClass.RaiseZonesRemovedEvent, AddressOf RaiseZonesRemoved
            AddHandler m_SyncClass.RaiseUDFsUpdatedEvent, AddressOf RaiseUDFsUpdated
            AddHandler m_SyncClass.RaiseUDFsRemovedEvent, AddressOf RaiseUDFsRemoved
            ' The thread starts only after every handler is attached, so no event raised early is
            ' lost.
            m_SyncClass.StartThread()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stops the thread before detaching handlers, so the worker does not raise events into a
    ''' half-detached plugin, then drops the reference before the base teardown.
    ''' </summary>
    Public Overrides Sub StopWatchingTables()
        If m_SyncClass IsNot Nothing Then
            m_SyncClass.StopThread()
            ' This list must mirror the AddHandler list in StartWatchingTables; a handler left
            ' attached would keep this instance reachable from the stopped worker.
            RemoveHandler m_SyncClass.RaiseActivitiesAddedEvent, AddressOf RaiseActivitiesAdded
            RemoveHandler m_SyncClass.RaiseBadgesUpdatedEvent, AddressOf RaiseBadgesUpdated
            RemoveHandler m_SyncClass.RaiseBadgesRemovedEvent, AddressOf RaiseBadgesRemoved
            RemoveHandler m_SyncClass.RaiseCompaniesUpdatedEvent, AddressOf RaiseCompaniesUpdated
            RemoveHandler m_SyncClass.RaiseCompaniesRemovedEvent, AddressOf RaiseCompaniesRemoved
            RemoveHandler m_SyncClass.RaiseDoorsUpdatedEvent, AddressOf RaiseDoorsUpdated
            RemoveHandler m_SyncClass.RaiseDoorsRemovedEvent, AddressOf RaiseDoorsRemoved
            RemoveHandler m_SyncClass.RaiseGroupsReadersUpdatedEvent, AddressOf RaiseGroupsReadersUpdated
            RemoveHandler m_SyncClass.RaiseGroupsReadersRemovedEvent, AddressOf RaiseGroupsReadersRemoved
            RemoveHandler m_SyncClass.RaiseGroupsUpdatedEvent, AddressOf RaiseGroupsUpdated
            RemoveHandler m_SyncClass.RaiseGroupsRemovedEvent, AddressOf RaiseGroupsRemoved
            RemoveHandler m_SyncClass.RaiseGroupsUsersUpdatedEvent, AddressOf RaiseGroupsUsersUpdated
            RemoveHandler m_SyncClass.RaiseGroupsUsersRemovedEvent, AddressOf RaiseGroupsUsersRemoved

            RemoveHandler m_SyncClass.RaiseloggedEventEvent, AddressOf RaiseLoggedEvent
            RemoveHandler m_SyncClass.RaisePicturesUpdatedEvent, AddressOf RaisePicturesUpdated
            RemoveHandler m_SyncClass.RaiseReadersUpdatedEvent, AddressOf RaiseReadersUpdated
            RemoveHandler m_SyncClass.RaiseReadersRemovedEvent, AddressOf RaiseReadersRemoved
            RemoveHandler m_SyncClass.RaiseSendActivitiesdEvent, AddressOf SendXPressEntryActivitiesToDM
            RemoveHandler m_SyncClass.RaiseTableStateChangedFromDataManagerEvent, AddressOf RaiseTableStateChangedFromDataManager

            RemoveHandler m_SyncClass.RaiseTimezoneIntervalsUpdatedEvent, AddressOf RaiseTimezoneIntervalsUpdated
            RemoveHandler m_SyncClass.RaiseTimezoneIntervalsRemovedEvent, AddressOf RaiseTimezoneIntervalsRemoved
            RemoveHandler m_SyncClass.RaiseTimezonesUpdatedEvent, AddressOf RaiseTimezonesUpdated
            RemoveHandler m_SyncClass.RaiseTimezonesRemovedEvent, AddressOf RaiseTimezonesRemoved
            RemoveHandler m_SyncClass.RaiseHolidaysUpdatedEvent, AddressOf RaiseHolidaysUpdated
            RemoveHandler m_SyncClass.RaiseHolidaysRemovedEvent, AddressOf RaiseHolidaysRemoved
            RemoveHandler m_SyncClass.RaiseUsersLastZoneUpdatedEvent, AddressOf OnSyncUsersLastZoneUpdated
            RemoveHandler m_SyncClass.RaiseUsersUpdatedEvent, AddressOf OnSyncUsersUpdated
            RemoveHandler m_SyncClass.RaiseUsersRemovedEvent, AddressOf RaiseUsersRemoved
            RemoveHandler m_SyncClass.RaiseZonesUpdatedEvent, AddressOf RaiseZonesUpdated
            RemoveHandler m_SyncClass.RaiseZonesRemovedEvent, AddressOf RaiseZonesRemoved
            RemoveHandler m_SyncClass.RaiseUDFsUpdatedEvent, AddressOf RaiseUDFsUpdated
            RemoveHandler m_SyncClass.RaiseUDFsRemovedEvent, AddressOf RaiseUDFsRemoved
            m_SyncClass = Nothing
        End If
        MyBase.StopWatchingTables()
    End Sub

    ''' <summary>
    ''' Always passes False as the base method's second argument.
    ''' </summary>
    Private Sub OnSyncUsersLastZoneUpdated(ByVal lst As List(Of BaseData))
        RaiseUsersLastZoneUpdated(lst, False)
    End Sub

    ''' <summary>
    ''' Always passes Nothing as the base method's second argument.
    ''' </summary>
    Private Sub OnSyncUsersUpdated(ByVal lst As List(Of BaseData))
        RaiseUsersUpdated(lst, Nothing)
    End Sub

End Class
