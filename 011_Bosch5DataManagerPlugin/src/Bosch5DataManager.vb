' Links the host access-control data to an external access system's two SQL Server databases, an
' ACE database and an event log database, and hands table synchronisation to a background sync
' object. Settings supply both connection strings, and the connection wrapper objects are rebuilt
' each time a connection test runs. The stored-procedure check and the activity push both rely on
' those objects. Each local activity is resolved to user, badge, reader and zone details from the
' local database and sent as an event through one stored procedure. A granted entry by a known
' user also updates that user's area through a second procedure. Sync requests from the host only
' set flags on the sync object under a shared lock; StartWatchingTables creates, wires and starts
' that object, and StopWatchingTables stops and releases it, so the update methods need watching
' to have started.
Imports DataManagerBase.modDataManagerEnums
Imports Ralvaria.Utilities
Imports System.Data.Common
Imports SystemFramework = Ralvaria.Utilities.modGeneral
Imports Ralvaria.Utilities.Logging.cProcessLog
Imports DataManagerBase.General_Functions
Imports DataManagerBase
Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports AxACMGR100Lib
Imports System.Collections.Concurrent
Imports Ralvaria.Models
Imports Bosch5DataManagerPlugin.Bosch5SyncClass

Public Class Bosch5DataManager
    Inherits DataManagerBase.cBaseDataManager

    ''' <summary>
    ''' Procedure on the ACE database that records a known user's new area; it is called only after
    ''' an event insert succeeds for a granted entry.
    ''' </summary>
    Private Const SP_UPDATE_USER_ACCESS As String = "[acedb].[dbo].[Ralvaria_updateUserAccess]"
    ''' <summary>
    ''' Procedure on the event log database that records one reader event; its existence is checked
    ''' in CheckStoredProceduresExist with the same bracketed name.
    ''' </summary>
    Private Const SP_INSERT_EVENT As String = "[BISEventLog].[dbo].[Ralvaria_insertEvent]"

    Private m_EventLogDatabaseConnString As String
    Private m_ACEDatabaseConnString As String
    ''' <summary>
    ''' Stays Nothing until a connection test runs, and each test replaces it with a new wrapper;
    ''' AddActivity returns IGNORABLE_ERROR while it is Nothing.
    ''' </summary>
    Private m_BoschEventLogConn As cDb = Nothing
    ''' <summary>
    ''' Same lifecycle as the event log wrapper, rebuilt by each ACE connection test; the
    ''' stored-procedure check dereferences it without a null test, so a test must run first.
    ''' </summary>
    Private m_BoschACEConn As cDb = Nothing
    ''' <summary>
    ''' Server, user name and password are copied from the "server", "username" and "password"
    ''' settings keys in SetSettings.
    ''' </summary>
    Private m_server As String = ""
    Private m_username As String = ""
    Private m_password As String = ""
    Private m_bUseDbConn As Boolean = False
    Private m_bUseCardCode As Boolean = False
    Private m_bTrimCard As Boolean = False
    Private m_sLastTimestampFormat As String = "yyyy-MM-dd HH:mm:ss"
    Private m_iMinNumHours As Integer = 24
    Private m_lLastEvent As Long = 0
    Private m_sMyIP As String = "10.10.32.38"
    Private m_sMusterReaderIdentifier As String = "muster"
    Private m_bMusterReaderIdentifierStartsWith As Boolean = False
    ''' <summary>
    ''' Read from the download_pictures setting; when activities are not pushed, it alone decides
    ''' whether SetSettings tests the ACE connection.
    ''' </summary>
    Private m_bDownloadPictures As Boolean = False
    Private AllEngineLock As New Object
    Private Engine As AccessEngine = Nothing
    Private m_SyncClass As Bosch5SyncClass = Nothing
    ''' <summary>
    ''' Guards m_SyncClass against being replaced, reconfigured or flagged while another thread is
    ''' using it; every sync request and the settings push take this lock.
    ''' </summary>
    Private m_SyncClassLock As New Object
    Private m_bWatching As Boolean = False

    ''' <summary>
    ''' Zero-based ordinal positions of the columns in a user query row, from PERSID at 0 to
    ''' NUMBERPLATE at 68.
    ''' </summary>
    Private Enum USERQUERYCOLUMNS
        PERSID = 0
        PERSNO = 1
        PERSCODE = 2
        PERSCLASS = 3
        RANKCODE = 4
        LASTNAME = 5
        FIRSTNAME = 6
        DATEOFBIRTH = 7
        SEX = 8
        STREETHOUSENO = 9
        ZIPCODE = 10
        CITY = 11
        PHONEPRIVATE = 12
        COMPANYID = 13
        DATELASTCARD = 14
        STATUS = 15
        DATECREATED = 16
        DATEUPDATED = 17
        DATEDELETED = 18
        REVISER = 19
        DOMAIN = 20
        SUBDOMAIN = 21
        MAIDENNAME = 22
        GRADE = 23
        MARITALSTATUS = 24
        ARISTOCRAY = 25
        NATIONALITY = 26
        COUNTRY = 27
        ACTIVITY = 28
        REASONSTAY = 29
        REASONACTIVITY = 30
        ATTENDANT = 31
        DEPARTMATTEND = 32
        REMARK = 33
        RESEARCH = 34
        IDTYPE = 35
        IDNUMBER = 36
        IDVALIDUNTILL = 37
        RESERVE1 = 38
        RESERVE2 = 39
        RESERVE3 = 40
        RESERVE4 = 41
        RESERVE5 = 42
        EMAIL = 43
        LAYOUT = 44
        DAR = 45
        SIZEOFPERS = 46
        CITYOFBIRTH = 47
        FIRSTREGISTRATION = 48
        PHONEMOBILE = 49
        PHONEOFFICE = 50
        PHONEOTHER = 51
        FAXPRIVATE = 52
        FAXOFFICE = 53
        WEBPAGEURL = 54
        DEPARTMENT = 55
        COSTCENTRE = 56
        CENTRALOFFICE = 57
        JOB = 58
        RESERVE6 = 59
        RESERVE7 = 60
        RESERVE8 = 61
        RESERVE9 = 62
        RESERVE10 = 63
        CLIENTID = 64
        PERSCLASSID = 65
        GLOBALLYADMINISTERED = 66
        ADDITIONALLASTNAME = 67
        NUMBERPLATE = 68
    End Enum

    Public Overrides Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE
        Return DATAMANAGER_TYPE.BOSCH_5_ACE
    End Function

    ''' <summary>
    ''' Always returns True and puts a fixed note in sErr, because status is tracked by the
    ''' background sync object rather than here.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        sErr = "This is implemented by the background class."
        Return True
    End Function

    ''' <summary>
    ''' Tests the ACE connection and then the event log connection; both tests always run, even when
    ''' the first fails, and their messages are appended to any text already in sErr. The event log
    ''' error is prefixed with a line break even when the ACE test passed, so sErr may start with
    ''' one. As a side effect, both wrapper objects are rebuilt from the current connection strings.
    ''' Returns True only when both connections open.
    ''' </summary>
    Public Function CheckBoschDB(Optional ByRef sErr As String = "") As Boolean
        Dim bSuccessACE As Boolean
        Dim bSuccessEventLog As Boolean
        Dim sErrACE As String = ""
        Dim sErrEventLog As String = ""

        RaiseLoggedEvent("Attempting to connect to ACE DB...", Logging.LOG_TYPE.VERBOSE)
        bSuccessACE = TestBoschACEConnection(sErrACE)
        If bSuccessACE = False Then
            sErr = sErr & sErrACE
        Else
            RaiseLoggedEvent("Connected to ACE DB!", Logging.LOG_TYPE.INFORMATION)
        End If

        RaiseLoggedEvent("Attempting to connect to Event Log DB...", Logging.LOG_TYPE.VERBOSE)
        bSuccessEventLog = TestBoschEventLogConnection(sErrEventLog)
        If bSuccessEventLog = False Then
            sErr = sErr & vbCrLf & sErrEventLog
        Else
            RaiseLoggedEvent("Connected to EventLog DB!", Logging.LOG_TYPE.INFORMATION)
        End If

        Return bSuccessACE And bSuccessEventLog
    End Function

    ''' <summary>
    ''' Creates a new wrapper from the current ACE connection string on every call, so a changed
    ''' setting takes effect at the next test. Any error text is prefixed with a line naming the
    ''' database.
    ''' </summary>
    Public Function TestBoschACEConnection(Optional ByRef sErr As String = "") As Boolean
        m_BoschACEConn = New cDb(m_ACEDatabaseConnString, "System.Data.SqlClient")
        Dim bSuccess = TestBoschDBConnection(m_BoschACEConn, sErr)
        If Not bSuccess Then
            sErr = "Failed to connect to ACE database with error: " & vbCrLf & sErr
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Mirrors the ACE test for the event log database and replaces m_BoschEventLogConn in the same
    ''' way.
    ''' </summary>
    Public Function TestBoschEventLogConnection(Optional ByRef sErr As String = "") As Boolean
        m_BoschEventLogConn = New cDb(m_EventLogDatabaseConnString, "System.Data.SqlClient")
        Dim bSuccess = TestBoschDBConnection(m_BoschEventLogConn, sErr)
        If Not bSuccess Then
            sErr = "Failed to connect to EventLog database with error: " & vbCrLf & sErr
        End If
        Return bSuccess
    End Function
    
    ''' <summary>
    ''' Opens and immediately closes one connection to prove the string works. Any exception counts
    ''' as failure, including the null-reference one raised when CreateDbConnection returns Nothing.
    ''' The exception message is appended after whatever CreateDbConnection already wrote into sErr,
    ''' separated by a line break. The Finally block closes the connection only if it actually
    ''' reached the Open state.
    ''' </summary>
    Private Function TestBoschDBConnection(dbConn As cDb, Optional ByRef sErr As String = "")
        Dim dbCon As DbConnection = Nothing
        Dim bSuccess As Boolean = True

        Try
            dbCon = dbConn.CreateDbConnection(sErr)
            dbCon.Open()
        Catch e As Exception
            bSuccess = False
            If String.IsNullOrEmpty(sErr) Then
                sErr = "Error Message: " & e.Message
            Else
                sErr = sErr & vbCrLf & "Error Message: " & e.Message
            End If
        Finally
            If dbCon IsNot Nothing Then
                If dbCon.State = ConnectionState.Open Then
                    dbCon.Close()
                End If

                dbCon = Nothing
            End If
        End Try

        Return bSuccess
    End Function

    Public Overrides Function GetSettings() As System.Collections.Hashtable
        Return m_htSettings
    End Function

    Public Overrides Sub SetSettings(ht As System.Collections.Hashtable, dbConn As Ralvaria.Utilities.cDb)
        MyBase.SetSettings(ht, dbConn)

        If m_htSettings.ContainsKey("ACEDbConnectionString") Then
            m_ACEDatabaseConnString = m_htSettings("ACEDbConnectionString")
        End If

        If m_htSettings.ContainsKey("ACEDbConnStringPassword") Then
            m_ACEDatabaseConnString = m_ACEDatabaseConnString.Replace("@Password", "'" & m_htSettings("ACEDbConnStringPassword") & "'")
        End If

        If m_htSettings.ContainsKey("EventLogDbConnectionString") Then
            m_EventLogDatabaseConnString = m_htSettings("EventLogDbConnectionString")
        End If

        If m_htSettings.ContainsKey("EventLogDbConnStringPassword") Then
            m_EventLogDatabaseConnString = m_EventLogDatabaseConnString.Replace("@Password", "'" & m_htSettings("EventLogDbConnStringPassword") & "'")
        End If

        If m_htSettings.ContainsKey("server") Then
            m_server = m_htSettings("server")
        End If

        If m_htSettings.ContainsKey("username") Then
            m_username = m_htSettings("username")
        End If

        If m_htSettings.ContainsKey("password") Then
            m_password = m_htSettings("password")
        End If

        If m_htSettings.ContainsKey("download_pictures") Then
            m_bDownloadPictures = m_htSettings("download_pictures")
        End If

        ' Passes the raw settings table on to a running sync object under the lock, so the
        ' background thread does not see a half-applied change. When watching has not started,
        ' nothing is passed on here; StartWatchingTables later hands m_htSettings to the new
        ' object instead.
        SyncLock m_SyncClassLock
            If m_SyncClass IsNot Nothing Then
                m_SyncClass.SetSettings(ht)
            End If
        End SyncLock

        Dim sErr As String = ""
        ' When activities are pushed to the external system, both databases must be reachable and
        ' both stored procedures must exist. Failures are only logged at WARNING, and settings
        ' stay applied either way.
        If Me.m_bActivitiesToDM Then
            Dim bSuccess = CheckBoschDB(sErr)
            If Not bSuccess And Not String.IsNullOrEmpty(sErr) Then
                RaiseLoggedEvent(sErr, Logging.LOG_TYPE.WARNING)
            End If

            If bSuccess Then
                If Not CheckStoredProceduresExist(sErr) Then
                    RaiseLoggedEvent("Stored procedure check failed: " & sErr, Logging.LOG_TYPE.WARNING)
                    Return
                End If
            End If
        Else
            ' Without the activity push, only picture download needs the ACE database, so just
            ' that connection is tested.
            If m_bDownloadPictures Then
                Dim bSuccess = TestBoschACEConnection(sErr)
                If Not bSuccess And Not String.IsNullOrEmpty(sErr) Then
                    RaiseLoggedEvent(sErr, Logging.LOG_TYPE.WARNING)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Opens the setup dialog with the current settings table and the local database connection,
    ''' and returns the dialog result unchanged.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As System.Windows.Forms.DialogResult
        RaiseLoggedEvent("Begin ShowSettingsForm", Logging.LOG_TYPE.DEBUG)
        Dim frm As New frmBosch5DataManager
        Dim eRes As DialogResult = frm.ShowBoschDataSetup(m_htSettings, g_dbConn)

        RaiseLoggedEvent("End ShowSettingsForm", Logging.LOG_TYPE.DEBUG)
        Return eRes

    End Function

    ''' <summary>
    ''' Occupancy pulling is only flagged for the sync thread, and m_SyncClass must exist by then.
    ''' Activity pushing happens here, on the caller's thread, after a fresh test of both
    ''' connections. That test also rebuilds the connection wrappers the push will use. Always
    ''' returns True, whether or not the databases were reached.
    ''' </summary>
    Public Overrides Function UpdateOccupancy(ByVal sender As Object) As Boolean
        If m_bPullOccupancy Then
            SyncLock m_SyncClassLock
                m_SyncClass.OccupancySyncRequested = True
            End SyncLock
        End If

        If m_bActivitiesToDM Then
            'Check if Bosch DB exists
            Dim sErr As String = ""
            Dim boDBexists As Boolean = CheckBoschDB(sErr)
            If boDBexists Then
                RaiseLoggedEvent("Connected to BOSCH DB. Sending activities.", Logging.LOG_TYPE.DEBUG)
                SendXPressEntryActivitiesToDM(sender)
            Else
                RaiseLoggedEvent("Failed to connect to BOSCH DB: " & sErr, Logging.LOG_TYPE.WARNING)
            End If
        End If

        RaiseLoggedEvent("Sent Command to Update Activities", Logging.LOG_TYPE.DEBUG)
        Return True

    End Function

    ''' <summary>
    ''' Opens one connection to each database and asks SQL Server whether each procedure exists.
    ''' OBJECT_ID with type 'P' yields a non-null id only for a stored procedure, so the query
    ''' returns 1 or 0. Both wrappers must already exist, which the connection test just before the
    ''' call ensures. If the first query throws, the error is logged at DEBUG and bDoesExist is
    ''' still False.
    ''' </summary>
    Private Function CheckStoredProceduresExist(ByRef sErr As String) As Boolean
        Dim sCheckStoredProcQuery As String
        Dim bDoesExist As Boolean
        Using conACE As DbConnection = m_BoschACEConn.CreateDbConnection(sErr),
              conEvent As DbConnection = m_BoschEventLogConn.CreateDbConnection(sErr)

            ' Both opens share one Try, so a failure on either database gives the same generic
            ' message, and the Using block disposes both connections.
            Try
                conACE.Open()
                conEvent.Open()
            Catch ex As Exception
                sErr = "Failed to connect to BOSCH DB"
                Return False
            End Try

            sCheckStoredProcQuery = "IF OBJECT_ID('[acedb].[dbo].[Ralvaria_updateUserAccess]', 'P') IS NOT NULL SELECT 1 ELSE SELECT 0"
            Try
                Using command As DbCommand = m_BoschACEConn.NewDbCommand(sCheckStoredProcQuery, conACE)
                    bDoesExist = Convert.ToBoolean(command.ExecuteScalar())

                    If Not bDoesExist Then
                        sErr = "Stored procedure [acedb].[dbo].[Ralvaria_updateUserAccess] does not exist on ACE DB."
                    End If
                End Using

                sCheckStoredProcQuery = "IF OBJECT_ID('[BISEventLog].[dbo].[Ralvaria_insertEvent]', 'P') IS NOT NULL SELECT 1 ELSE SELECT 0"
                Using command As DbCommand = m_BoschEventLogConn.NewDbCommand(sCheckStoredProcQuery, conEvent)
                    bDoesExist = Convert.ToBoolean(command.ExecuteScalar())

                    If Not bDoesExist Then
                        sErr = "Stored procedure [BISEventLog].[dbo].[Ralvaria_insertEvent] does not exist on BISEventLog DB."
                    End If
                End Using
            Catch ex As Exception
                RaiseLoggedEvent("Unable to check for stored procedures with error: " & GetExceptionText(ex, 25), Logging.LOG_TYPE.DEBUG)
            End Try

            Return bDoesExist
        End Using
    End Function

    ''' <summary>
    ''' Converts one local activity into an event row in the external event log and, for a granted
    ''' entry by a known user, also updates that user's area in the ACE database. Local database
    ''' errors return DB_ERROR. Missing or unmatched data returns IGNORED. Unreachable external
    ''' databases, or a missing procedure, return IGNORABLE_ERROR. OK is returned only when the last
    ''' command run affected at least one row.
    ''' </summary>
    Public Overrides Function AddActivity(ByVal obj As Ralvaria.Models.ActivityData, sender As Object,
                             ByRef sErr As String, Optional conn As System.Data.Common.DbConnection = Nothing,
                             Optional trans As DbTransaction = Nothing) As modXPEModelDataTypes.ACTIVITY_RESULT

        RaiseLoggedEvent("Begin AddActivity", Logging.LOG_TYPE.DEBUG)

        ' Starts as FAILED; only the row count check at the end of the Using block turns it into
        ' OK.
        Dim eRes As modXPEModelDataTypes.ACTIVITY_RESULT = modXPEModelDataTypes.ACTIVITY_RESULT.FAILED

        Dim sUserAccessExtID As String = ""
        Dim sFirstName As String = ""
        Dim sLastName As String = ""
        Dim sCardID As String = ""
        Dim sBadgeNumStr As String = ""
        Dim sEmpIDStr As String = ""
        Dim sReaderNameValue As String = ""
        Dim sAreaID As String = ""
        Dim sAreaNameValue As String = ""
        Dim sAreaOldNameValue As String = ""
        ' Format templates filled in later: the reader name goes into the device address, and
        ' sign, hours and minutes go into the time zone label.
        Dim sDeviceAddress As String = "AccessEngine.Devices.{0}.Event"
        Dim stimezone As String = "(GMT{0}{1}:{2})"
        Dim iAccessGranted As Integer = 0
        Dim iUserKnown As Integer = 0
        ' Nothing assigns this, so it is sent to the event procedure as 0.
        Dim iEventId As Integer

        'If event grants access or user is known and present
        If obj.entry_granted Then
            'Access is granted
            iAccessGranted = 1
            iUserKnown = 1
        Else
            'Access is denied
            iAccessGranted = 0
            If obj.user_id > 0 Then
                'User is known
                iUserKnown = 1
            End If
        End If

        'Get GMT timezone string
        Dim timezoneNow As Date = DateTime.Now
        ' UTC minus local time, so the sign is the reverse of the usual offset. For local UTC+2
        ' the difference is -2 hours, which gives "+" and "02", and the label becomes
        ' "(GMT+02:00)". For UTC-5 it is +5 hours, giving "(GMT-05:00)". At UTC, zero hours takes
        ' the "-" branch and gives "(GMT-00:00)". Any nonzero minute part is written as 30.
        Dim timezoneDifference As System.TimeSpan = timezoneNow.ToUniversalTime - timezoneNow
        stimezone = String.Format(stimezone, IIf(timezoneDifference.Hours >= 0, "-", "+"), IIf(Math.Abs(timezoneDifference.Hours) < 10, "0" & Math.Abs(timezoneDifference.Hours), Math.Abs(timezoneDifference.Hours)), IIf(timezoneDifference.Minutes = 0, "00", "30"))

        If iUserKnown <> 0 Then
            ' Looks up names and external ids for the user and badge pair. The WHERE test on b.id
            ' means a user without that badge yields no row even with the LEFT JOIN. When several
            ' rows match, only the first is used.
            Dim sSql As String = "SELECT u.first_name, u.last_name, u.external_id as user_external, b.external_id as badge_external, b.badge_no, b.facility_code FROM users u LEFT JOIN badges b ON b.user_id = u.id WHERE u.id = " & obj.user_id & " AND b.id = " & obj.badge_id
            Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSql, conn, trans, sErr)
            If dt Is Nothing Then Return modXPEModelDataTypes.ACTIVITY_RESULT.DB_ERROR
            If dt.Rows.Count = 0 Then
                sErr = "No user / badge pair found with user " & obj.user_id & " and badge " & obj.badge_id
                Return modXPEModelDataTypes.ACTIVITY_RESULT.IGNORED
            End If

            ' External ids from the local tables pass through RemoveDMPrefix before being sent, in
            ' the same way as the card and area ids below.
            sUserAccessExtID = RemoveDMPrefix(NullToString(dt.Rows(0)("user_external"), ""))
            sFirstName = NullToString(dt.Rows(0)("first_name"), "")
            sLastName = NullToString(dt.Rows(0)("last_name"), "")
            sCardID = RemoveDMPrefix(NullToString(dt.Rows(0)("badge_external"), ""))
            sBadgeNumStr = NullToString(dt.Rows(0)("badge_no"), "")
            sEmpIDStr = NullToString(dt.Rows(0)("facility_code"), "")
        End If

        ' A badge number is required even for known users. For unknown users it is the only
        ' identifying value sent.
        If String.IsNullOrEmpty(obj.badge_no) Then
            sErr = "Empty Badge Number In AddActivity"
            Return modXPEModelDataTypes.ACTIVITY_RESULT.IGNORED
        End If

        ' The badge number from the local badges table wins; the activity's own badge number is
        ' only a fallback.
        If String.IsNullOrEmpty(sBadgeNumStr) Then
            sBadgeNumStr = obj.badge_no
        End If

        ' Left-pads with zeros to at least 12 characters, for example "1234" becomes
        ' "000000001234"; longer numbers are left as they are.
        Do While sBadgeNumStr.Length < 12
            sBadgeNumStr = "0" & sBadgeNumStr
        Loop

        ' Pads the facility code to at least 6 characters. For unknown users nothing fills it, so
        ' it becomes "000000".
        Do While sEmpIDStr.Length < 6
            sEmpIDStr = "0" & sEmpIDStr
        Loop

        ' Reader and area details are resolved only when the activity names a destination zone.
        ' Otherwise they stay empty, and the device address becomes "AccessEngine.Devices..Event".
        If obj.zone_end_id > 0 Then
            Dim sSql As String = "SELECT d.*, r1.name as reader_1_name, r1.external_id as reader_1_external, r2.name as reader_2_name, r2.external_id as reader_2_external, z1.name as zone_1_name, z1.external_id as zone_1_external, z2.name as zone_2_name, z2.external_id as zone_2_external from doors d LEFT JOIN zones z1 ON z1.id = d.zone_1_id LEFT JOIN zones z2 ON z2.id = d.zone_2_id LEFT JOIN readers r1 ON r1.id = d.external_entry_reader_id LEFT JOIN readers r2 ON r2.id = d.external_exit_reader_id where d.id=" & obj.door_id
            Dim dtDoor As DataTable = g_dbConn.GetDataTableBySQL(sSql, conn, trans, sErr)
            If IsNothing(dtDoor) Then
                Return modXPEModelDataTypes.ACTIVITY_RESULT.DB_ERROR
            ElseIf dtDoor.Rows.Count < 1 Then
                sErr = "Failed to get door from Activity. Door id-" & obj.door_id & ". Exiting Activity Push."
                Return modXPEModelDataTypes.ACTIVITY_RESULT.IGNORED
            Else
                ' Works out the direction of travel through the door. If the destination is the
                ' door's zone 2, it uses the entry reader, with zone 2 as the new area and zone 1
                ' as the old one. Any other destination, including one matching neither zone, uses
                ' the exit reader, with the zones swapped. A null zone_2_id reads as -1, so it
                ' never matches a positive destination.
                If NullToInteger(dtDoor.Rows(0)("zone_2_id"), -1) = obj.zone_end_id Then
                    NullToString(dtDoor.Rows(0)("reader_1_external"), "")
                    sReaderNameValue = NullToString(dtDoor.Rows(0)("reader_1_name"), "")
                    sAreaID = RemoveDMPrefix(NullToString(dtDoor.Rows(0)("zone_2_external"), ""))
                    sAreaNameValue = NullToString(dtDoor.Rows(0)("zone_2_name"), "")
                    sAreaOldNameValue = NullToString(dtDoor.Rows(0)("zone_1_name"), "")
                Else
                    NullToString(dtDoor.Rows(0)("reader_2_external"), "")
                    sReaderNameValue = NullToString(dtDoor.Rows(0)("reader_2_name"), "")
                    sAreaID = RemoveDMPrefix(NullToString(dtDoor.Rows(0)("zone_1_external"), ""))
                    sAreaNameValue = NullToString(dtDoor.Rows(0)("zone_1_name"), "")
                    sAreaOldNameValue = NullToString(dtDoor.Rows(0)("zone_2_name"), "")
                End If
            End If
        End If

        ' With reader name "Main In", this gives "AccessEngine.Devices.Main In.Event".
        sDeviceAddress = String.Format(sDeviceAddress, sReaderNameValue)

        'Create event log connection
        If m_BoschEventLogConn Is Nothing Then
            sErr = "Event log connection not properly configured. Check setup form."
            Return modXPEModelDataTypes.ACTIVITY_RESULT.IGNORABLE_ERROR
        End If

        If m_BoschACEConn Is Nothing Then
            sErr = "ACE DB connection not properly configured. Check setup form."
            Return modXPEModelDataTypes.ACTIVITY_RESULT.IGNORABLE_ERROR
        End If

        ' Each call opens its own pair of connections and disposes both when the Using block ends,
        ' including on every early Return inside it.
        Using conACE As DbConnection = m_BoschACEConn.CreateDbConnection(sErr),
              conEvent As DbConnection = m_BoschEventLogConn.CreateDbConnection(sErr)
            If conACE Is Nothing Or conEvent Is Nothing Then
                Return modXPEModelDataTypes.ACTIVITY_RESULT.IGNORABLE_ERROR
            End If

            Try
                conACE.Open()
            Catch ex As Exception
                sErr = "Could not connect to ACE DB." & vbCrLf & "Error: " & ex.Message
                Return modXPEModelDataTypes.ACTIVITY_RESULT.IGNORABLE_ERROR
            End Try

            Try
                conEvent.Open()
            Catch ex As Exception
                sErr = "Could not connect to EventLog DB." & vbCrLf & "Error: " & ex.Message
                Return modXPEModelDataTypes.ACTIVITY_RESULT.IGNORABLE_ERROR
            End Try

            ' Parameter names must match the event procedure's signature. The event time is
            ' converted to local time and passed as a string-typed value, and fixed values fill
            ' the detector type, card version, device type and location fields.
            Dim params As New List(Of DbParameter) From {
                m_BoschEventLogConn.NewDbParameter("@addressIN", DbType.String, sDeviceAddress),
                m_BoschEventLogConn.NewDbParameter("@accessGranted", DbType.Int32, iAccessGranted),
                m_BoschEventLogConn.NewDbParameter("@userKnown", DbType.String, iUserKnown),
                m_BoschEventLogConn.NewDbParameter("@operatorNameIN", DbType.String, ""),
                m_BoschEventLogConn.NewDbParameter("@eventIdIN", DbType.String, iEventId),
                m_BoschEventLogConn.NewDbParameter("@opcEventCreationTimeIN", DbType.String, obj.timestamp.ToLocalTime),
                m_BoschEventLogConn.NewDbParameter("@detectorTypeNameIN", DbType.String, "READER"),
                m_BoschEventLogConn.NewDbParameter("@firstnameIN", DbType.String, sFirstName),
                m_BoschEventLogConn.NewDbParameter("@lastnameIN", DbType.String, sLastName),
                m_BoschEventLogConn.NewDbParameter("@cardIdIN", DbType.String, sCardID),
                m_BoschEventLogConn.NewDbParameter("@persIdIN", DbType.String, sUserAccessExtID),
                m_BoschEventLogConn.NewDbParameter("@cardNoIN", DbType.String, sBadgeNumStr),
                m_BoschEventLogConn.NewDbParameter("@readerNameIN", DbType.String, sReaderNameValue),
                m_BoschEventLogConn.NewDbParameter("@areaNameIN", DbType.String, sAreaNameValue),
                m_BoschEventLogConn.NewDbParameter("@areaIDIN", DbType.String, sAreaID),
                m_BoschEventLogConn.NewDbParameter("@areaOldNameIN", DbType.String, sAreaOldNameValue),
                m_BoschEventLogConn.NewDbParameter("@customCodeIN", DbType.String, sEmpIDStr),
                m_BoschEventLogConn.NewDbParameter("@cardVersionIN", DbType.String, "00"),
                m_BoschEventLogConn.NewDbParameter("@devTypeIN", DbType.String, "READER"),
                m_BoschEventLogConn.NewDbParameter("@ortsfadIN", DbType.String, "BIS.Detectors without location"),
                m_BoschEventLogConn.NewDbParameter("@tzNAMEIN", DbType.String, stimezone),
                m_BoschEventLogConn.NewDbParameter("@userChangeIN", DbType.String, "")
            }

            ' The command is built on the event log connection. ExecuteNonQuery returns the rows
            ' affected, and only a positive count counts as sent.
            Dim command = m_BoschEventLogConn.NewDbCommand(SP_INSERT_EVENT, conEvent)
            For Each param In params
                command.Parameters.Add(param)
            Next

            command.CommandType = CommandType.StoredProcedure

            Dim iRetVal As Long = -1
            Try
                iRetVal = command.ExecuteNonQuery()
            Catch ex As Exception
                sErr = ex.Message
                ' A missing procedure is reported as ignorable so the activity is not treated as a
                ' hard failure. Any other error leaves eRes at FAILED, and iRetVal stays at -1.
                If sErr.Contains("Could not find stored procedure") Then
                    Return modXPEModelDataTypes.ACTIVITY_RESULT.IGNORABLE_ERROR
                Else
                    eRes = modXPEModelDataTypes.ACTIVITY_RESULT.FAILED
                End If
            End Try

            If iRetVal > 0 Then
                RaiseLoggedEvent("Event Sent: " & obj.timestamp.ToLocalTime, Logging.LOG_TYPE.VERBOSE)

                ' iUserKnown is an Integer used as a condition, so any nonzero value counts as
                ' known.
                If iUserKnown Then
                    ' Only granted entries move the user into the new area, so denied attempts by
                    ' known users are logged but change no occupancy.
                    If iAccessGranted = 1 Then
                        params = New List(Of DbParameter) From {
                            m_BoschACEConn.NewDbParameter("@persIdIN", DbType.String, sUserAccessExtID),
                            m_BoschACEConn.NewDbParameter("@areaIDIN", DbType.String, sAreaID),
                            m_BoschACEConn.NewDbParameter("@opcEventCreationTimeIN", DbType.String, obj.timestamp.ToLocalTime)
                        }

                        command = m_BoschACEConn.NewDbCommand(SP_UPDATE_USER_ACCESS, conACE)
                        For Each param In params
                            command.Parameters.Add(param)
                        Next

                        command.CommandType = CommandType.StoredProcedure

                        ' Reset so the final check reflects only the area update, not the earlier
                        ' event insert.
                        iRetVal = -1
                        Try
                            iRetVal = command.ExecuteNonQuery()
                        Catch ex As Exception
                            sErr = ex.Message
                            If sErr.Contains("Could not find stored procedure") Then
                                Return modXPEModelDataTypes.ACTIVITY_RESULT.IGNORABLE_ERROR
                            Else
                                eRes = modXPEModelDataTypes.ACTIVITY_RESULT.FAILED
                            End If
                        Finally
                            ' The Finally block runs even when the Catch above returns early, so a
                            ' missing procedure is still logged as a failed update before the
                            ' method exits.
                            If iRetVal > 0 Then
                                RaiseLoggedEvent("Updated user occupancy with user external ID: " & sUserAccessExtID, Logging.LOG_TYPE.DEBUG)
                            Else
                                RaiseLoggedEvent("Failed to update user occupancy with user external ID: " & sUserAccessExtID, Logging.LOG_TYPE.DEBUG)
                                eRes = modXPEModelDataTypes.ACTIVITY_RESULT.FAILED
                            End If
                        End Try
                    End If
                End If
            Else
                RaiseLoggedEvent("Event Failed to send.", Logging.LOG_TYPE.DEBUG)
            End If

            ' When the access update ran, its own row count decides OK. When it did not run, the
            ' event insert's count decides.
            If iRetVal > 0 Then
                eRes = modXPEModelDataTypes.ACTIVITY_RESULT.OK
            End If
            RaiseLoggedEvent("End AddActivity", Logging.LOG_TYPE.DEBUG)
            Return eRes
        End Using

    End Function

    '/// Update
    Public Overrides Function UpdatePartialTables(ByVal sender As Object) As Boolean

        'Lock on to the class to make sure it is not being used by the thread right now
        SyncLock m_SyncClassLock
            ' Only raises the flag; the partial sync itself runs later on the sync object's
            ' thread, so True means requested, not done. m_SyncClass must exist, which needs
            ' StartWatchingTables to have run.
            m_SyncClass.PartialSyncRequested = True
        End SyncLock

        'Signal that we should run a sync
        RaiseLoggedEvent("Sent Command to update partial tables", Logging.LOG_TYPE.DEBUG)

        'Return
        Return True

    End Function

    Public Overrides Function UpdateTables(ByVal sender As Object) As Boolean

        'Lock on to the class to make sure it is not being used by the thread right now
        SyncLock m_SyncClassLock
            ' Same pattern as the partial request: the flag is read by the background thread, and
            ' this method returns True at once.
            m_SyncClass.FullSyncRequested = True
        End SyncLock

        'Signal that we should run a sync
        RaiseLoggedEvent("Sent Command to update tables", Logging.LOG_TYPE.DEBUG)

        'Return
        Return True

    End Function

    Public Overrides Function UpdateCustomTables(ByVal sender As Object) As Boolean

        'Lock on to the class to make sure it is not being used by the thread right now
        SyncLock m_SyncClassLock
            ' Sets the custom sync flag under the same lock and returns True without waiting for
            ' the thread.
            m_SyncClass.CustomSyncRequested = True
        End SyncLock

        RaiseLoggedEvent("Custom Sync Finished Running Now : " & DateAndTime.Now.ToLongTimeString(), Logging.LOG_TYPE.ACTIONS)

        Return True

    End Function

    ''' <summary>
    ''' The base class starts first. Then, under the lock, a new sync object is built with the
    ''' settings, the three direction flags, the deleted-record and table-mapping callbacks, and the
    ''' local database connection. Each of its events is relayed to the matching Raise method here
    ''' before StartThread runs, so no event can be raised before it has a handler. Holding the lock
    ''' throughout keeps the request methods from flagging a half-wired object.
    ''' </summary>
    Public Overrides Sub StartWatchingTables()

        MyBase.StartWatchingTables()

        SyncLock m_SyncClassLock
            m_SyncClass = New Bosch5SyncClass(m_htSettings, m_bActivitiesToDM, m_bActivitiesFromDM, m_bPullOccupancy, AddressOf GetDeletedRecords, AddressOf GetChildDeletedRecords, AddressOf GetTableMappingsIntoHashTable, g_dbConn)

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
            AddHandler m_SyncClass.RaisePicturesRemovedEvent, AddressOf RaisePicturesRemoved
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
            AddHandler m_SyncClass.RaiseUsersLastZoneUpdatedEvent, AddressOf RaiseUsersLastZoneUpdated
            AddHandler m_SyncClass.RaiseUsersUpdatedEvent, AddressOf RaiseUsersUpdated
            AddHandler m_SyncClass.RaiseUsersRemovedEvent, AddressOf RaiseUsersRemoved
            AddHandler m_SyncClass.RaiseZonesUpdatedEvent, AddressOf RaiseZonesUpdated
            AddHandler m_SyncClass.RaiseZonesRemovedEvent, AddressOf RaiseZonesRemoved
            AddHandler m_SyncClass.RaiseUDFsUpdatedEvent, AddressOf RaiseUDFsUpdated
            AddHandler m_SyncClass.RaiseUDFsRemovedEvent, AddressOf RaiseUDFsRemoved
            ' Started last, inside the lock, after all handlers are attached.
            m_SyncClass.StartThread()
        End SyncLock

    End Sub

    ''' <summary>
    ''' The thread is stopped before handlers are removed, so events raised while it shuts down are
    ''' still relayed. The object is then dropped, and the base class stops last. Calling this when
    ''' watching never started skips straight to the base call.
    ''' </summary>
    Public Overrides Sub StopWatchingTables()
        If m_SyncClass IsNot Nothing Then
            m_SyncClass.StopThread()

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
            RemoveHandler m_SyncClass.RaisePicturesRemovedEvent, AddressOf RaisePicturesRemoved
            RemoveHandler m_SyncClass.RaiseReadersUpdatedEvent, AddressOf RaiseReadersUpdated
            RemoveHandler m_SyncClass.RaiseReadersRemovedEvent, AddressOf RaiseReadersRemoved
            RemoveHandler m_SyncClass.RaiseSendActivitiesdEvent, AddressOf SendXPressEntryActivitiesToDM
            RemoveHandler m_SyncClass.RaiseTimezoneIntervalsUpdatedEvent, AddressOf RaiseTimezoneIntervalsUpdated
            RemoveHandler m_SyncClass.RaiseTimezoneIntervalsRemovedEvent, AddressOf RaiseTimezoneIntervalsRemoved
            RemoveHandler m_SyncClass.RaiseTimezonesUpdatedEvent, AddressOf RaiseTimezonesUpdated
            RemoveHandler m_SyncClass.RaiseTimezonesRemovedEvent, AddressOf RaiseTimezonesRemoved
            RemoveHandler m_SyncClass.RaiseHolidaysUpdatedEvent, AddressOf RaiseHolidaysUpdated
            RemoveHandler m_SyncClass.RaiseHolidaysRemovedEvent, AddressOf RaiseHolidaysRemoved
            RemoveHandler m_SyncClass.RaiseUsersLastZoneUpdatedEvent, AddressOf RaiseUsersLastZoneUpdated
            RemoveHandler m_SyncClass.RaiseUsersUpdatedEvent, AddressOf RaiseUsersUpdated
            RemoveHandler m_SyncClass.RaiseUsersRemovedEvent, AddressOf RaiseUsersRemoved
            RemoveHandler m_SyncClass.RaiseZonesUpdatedEvent, AddressOf RaiseZonesUpdated
            RemoveHandler m_SyncClass.RaiseZonesRemovedEvent, AddressOf RaiseZonesRemoved
            m_SyncClass = Nothing
        End If

        MyBase.StopWatchingTables()
    End Sub

End Class
