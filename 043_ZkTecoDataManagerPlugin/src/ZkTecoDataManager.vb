' Synchronizes a remote access-control server with the local database. Access levels, persons,
' cards and photos are read over a REST API, while doors and level-to-door links are read straight
' from the server's PostgreSQL database through Npgsql; for each kind of record the base data
' manager's update and removal events are raised. UpdateTables runs UpdatePartialTables first
' (groups, then doors, then readers, then group-reader links) and then pages through users and
' badges, because later steps resolve external ids through mappings that earlier steps stored.
' Activities flow both ways: GetActivitiesFromDM pulls transactions, drops duplicates and maps the
' rest, and AddActivity pushes local badge events to a device push endpoint signed with an MD5
' token built from the registry code that RegisterDevice obtains. Shared mutable state covers the
' access token, registry code, session id and last-activity markers, and the markers are also
' written back into m_htSettings.
Imports DataManagerBase
Imports System.Data
Imports System.Management
Imports System.Text
Imports System.Linq
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json.Linq
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Threading
Imports RestSharp
Imports RestSharp.Authenticators
Imports Npgsql


Public Class ZkTecoDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' Registry code that signs push-protocol requests through CalculateToken. While it is empty,
    ''' AddActivity and GetHeartBeat call InitializeInformationInteraction, which can fill it by
    ''' registering the device. SetSettings reads it from the setting whose key is the device serial
    ''' number, the same key RegisterDevice passes when it raises its state change.
    ''' </summary>
    Private m_sRegistryCode As String = ""
    ''' <summary>
    ''' Host shared by every client BuildRestClient creates. REST reads go to m_sAPIPort, and the
    ''' device push calls (registry, cdata, ping, push) go to m_sPushAPIPort.
    ''' </summary>
    Private m_hostURL As String = "localhost"
    Private m_sAPIPort As String = "8098"
    Private m_sPushAPIPort As String = "8088"
    ''' <summary>
    ''' Device serial number. It is embedded in the SN query value of every push route, hashed into
    ''' the token between the registry code and the timestamp, and used as the settings key for the
    ''' registry code.
    ''' </summary>
    Private m_sDeviceSerialNo As String = ""
    Private m_username As String = ""
    ''' <summary>
    ''' Password, access token and database password pass through LoadPasswordField with the
    ''' data-protect flag, so enable_data_protect must be read before them. The access token is
    ''' appended to REST query strings and replaced by *** in logged routes.
    ''' </summary>
    Private m_password As String = ""
    Private m_accesstoken As String = ""
    Private m_bSoftwareEventsEnabled As Boolean = False
    Private m_bOverlyVerboseAPIData As Boolean = False
    Private m_bIgnoreSSLErrors As Boolean = False
    Private m_bUseHttps As Boolean = False
    ''' <summary>
    ''' Start of the transaction window; GetActivitiesFromDM keeps it no older than one day before
    ''' using it.
    ''' </summary>
    Private m_dtLastActivitySync As DateTime = DateTime.UtcNow.AddDays(-1)

    'Change in timestamps returned from zkteco after live events or history changed after NEW reader activity added
    '4 hours covers at least 1 change
    Private m_iMinNumHours As Integer = 4
    ''' <summary>
    ''' Running maximum of event ids kept by AddMessage and written to the last_activity setting
    ''' after each non-empty batch.
    ''' </summary>
    Private m_iLastActivityID As Integer = 0
    ''' <summary>
    ''' Person-list page size; SetSettings replaces zero or negative configured values with 100.
    ''' </summary>
    Private m_iPageSize = 100

    Private m_sDbserver As String = ""
    Private m_sDbport As String = ""
    Private m_sDbuser As String = ""
    Private m_sDbpassword As String = ""
    Private m_sDbName As String = ""
    ''' <summary>
    ''' SetSettings builds m_sZkTecoConnectionString only when this is true. Otherwise the string
    ''' keeps its previous value, starting empty, and the Npgsql reads of doors and level-door links
    ''' open with it.
    ''' </summary>
    Private m_bEnableDbConnection As Boolean = False
    Private m_sZkTecoConnectionString As String = ""
    ''' <summary>
    ''' Windows time zone id for the times the server reports. FindSystemTimeZoneById throws if the
    ''' id is unknown, which makes SetSettings fail.
    ''' </summary>
    Private m_timezoneinfo As String = "Pacific Standard Time"
    ''' <summary>
    ''' Area filter for persons. When m_bEnableArea is set and an area is chosen, the id is sent as
    ''' authAreaId, and persons are then filtered by authAreaId again on the client side.
    ''' </summary>
    Private m_sSelectedArea As String = ""
    Private m_bEnableArea As Boolean = False
    Private bEnableProtect As Boolean = False

    ''' <summary>
    ''' Session id parsed from the push configuration reply by ConfigureDevice. Once non-empty, it
    ''' is sent as a SessionID header on later push posts and non-ping SDK requests.
    ''' </summary>
    Private m_sessionId As String = ""
    ''' <summary>
    ''' m_syncLock serializes the push configuration call in ConfigureDevice, and m_lock serializes
    ''' device initialization and the ping in GetHeartBeat; the two locks are independent of each
    ''' other.
    ''' </summary>
    Private m_syncLock As New Object
    Private m_lock As New Object
    ''' <summary>
    ''' REST timeout in seconds. A value of 0 leaves the RestSharp client's default; any positive
    ''' value is converted to milliseconds in BuildRestClient.
    ''' </summary>
    Private m_iRESTTimeoutInSeconds As Integer = 0
    ''' <summary>
    ''' Pause in milliseconds before each person page request, applied by UpdateUsersAndBadges only
    ''' while the page number is below the page size.
    ''' </summary>
    Private m_iAPIDelayMS As Integer = 0
    ''' <summary>
    ''' When true, the person-list route asks for PhotoStatus=True so photos arrive inline as base64
    ''' personPhoto values.
    ''' </summary>
    Private m_bGetPhotosInBulk As Boolean = True
    ''' <summary>
    ''' Resolved from m_timezoneinfo in SetSettings and used to convert event times between the
    ''' server's local time and UTC in both directions.
    ''' </summary>
    Private tz As TimeZoneInfo


    ''' <summary>
    ''' Event result codes written to the event field of the rtlog body. AddActivity sends Open for
    ''' granted activities and IllegalAccess for denied ones, and reuses Open as the inoutstatus
    ''' value for entering.
    ''' </summary>
    Public Enum EventTypes As Integer
        Open = 0
        InvalidTime = 21
        IllegalAccess = 23
    End Enum

    ''' <summary>
    ''' Verify-type codes for the rtlog body. AddActivity starts from Others, switches to CardOnly
    ''' for a numeric card, and switches to Face for a granted activity whose card number is below
    ''' 1.
    ''' </summary>
    Public Enum VerifyTypes As Integer
        FingerFacePassword = 0
        FingerOnly = 1
        EmployeeNoVerification = 2
        PasswordOnly = 3
        CardOnly = 4
        FingerOrPassword = 5
        FingerOrCard = 6
        CardOrPassword = 7
        EmployeeNoAndFinger = 8
        FingerAndPassword = 9
        FingerAndCard = 10
        CardAndPassword = 11
        FingerprintAndPasswordOrcard = 12
        EmployeeNumberAndFingerprintOrPassword = 13
        EmployeeNumberAndFingerprintOrCardAndFingerprint = 14
        Face = 15
        FaceAndFingerprint = 16
        FaceAndPassword = 17
        FaceAndCard = 18
        FaceAndFingerprintOrCard = 19
        FaceAndFingerprintOrPassword = 20
        FingerVein = 21
        FingerveinAndPassword = 22
        FingerveinAndCard = 23
        FingerveinAndPasswordOrcard = 24
        Others = 200
    End Enum

    ''' <summary>
    ''' Returns one row per undeleted door with its entry and exit readers, their local ids and
    ''' names, and the names of both zones; only readers that have an external id and are not
    ''' deleted are joined. The left joins keep doors without a linked reader and leave those reader
    ''' columns null. MapActivityData treats passing an entry reader as moving from zone_1 into
    ''' zone_2 and an exit reader as the reverse.
    ''' </summary>
    Private Const sSQLReadersXPE As String = "select r_exit.external_id as exitReader, r_exit.id as exitReaderId,r_exit.name as exitReaderName," & vbCrLf &
                    "      r_entry.external_id as entryReader,r_entry.id as entryReaderId,r_entry.name as entryReaderName," & vbCrLf &
                    "      d.id as doorId,d.zone_1_id,d.zone_2_id,(select name from zones where id = d.zone_1_id) as zone_1_name," & vbCrLf &
                    "     (select name from zones where id = d.zone_2_id) as zone_2_name from doors d" & vbCrLf &
                    "     left join readers r_entry on r_entry.id= d.external_entry_reader_id and r_entry.external_id is not null and r_entry.deleted_at is null" & vbCrLf &
                    "     left join readers r_exit on d.external_exit_reader_id = r_exit.id and r_exit.external_id is not null and r_exit.deleted_at is null where d.deleted_at is null"

    Public Overrides Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE

        Return modDataManagerEnums.DATAMANAGER_TYPE.ZKTECO

    End Function

    ''' <summary>
    ''' Copies settings from the hashtable into fields; a missing key keeps the field's current
    ''' value, except selected_area, which resets to empty. Reading order matters: the data-protect
    ''' flag comes first because the password fields depend on it, the database fields precede the
    ''' connection string, and the device serial precedes the registry-code lookup that uses it as a
    ''' key.
    ''' </summary>
    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As cDb)
        MyBase.SetSettings(ht, dbConn)
        If ht.ContainsKey("enable_data_protect") Then
            bEnableProtect = CBool(ht("enable_data_protect"))
        End If
        If ht.Contains("hostURL") Then
            m_hostURL = NullToString(ht("hostURL"), "")
        End If

        If ht.Contains("restAPIPort") Then
            m_sAPIPort = NullToString(ht("restAPIPort"), "")
        End If

        If ht.Contains("pushAPIPort") Then
            m_sPushAPIPort = NullToString(ht("pushAPIPort"), "")
        End If

        If ht.Contains("deviceNo") Then
            m_sDeviceSerialNo = NullToString(ht("deviceNo"), "")
        End If

        If ht.Contains("username") Then
            m_username = NullToString(ht("username"), "")
        End If

        If ht.Contains("password") Then
            m_password = LoadPasswordField(bEnableProtect, CStr(ht("password")), Me)
        End If

        If ht.Contains("access_token") Then
            m_accesstoken = LoadPasswordField(bEnableProtect, CStr(ht("access_token")), Me)
        End If

        If ht.Contains("timezoneinfo") Then
            m_timezoneinfo = NullToString(ht("timezoneinfo"), "")
        End If
        ' The zone is resolved here and again at the end, and the final call is the one that
        ' stands. An unknown id already throws here, before the remaining settings are read.
        tz = TimeZoneInfo.FindSystemTimeZoneById(m_timezoneinfo)

        ' start of XPressEntry connection settings
        If ht.Contains("dbserver") Then
            m_sDbserver = CStr(ht("dbserver"))
        End If
        If ht.Contains("dbport") Then
            m_sDbport = CStr(ht("dbport"))
        End If
        If ht.Contains("dbuser") Then
            m_sDbuser = CStr(ht("dbuser"))
        End If
        If ht.Contains("dbpassword") Then
            m_sDbpassword = LoadPasswordField(bEnableProtect, CStr(ht("dbpassword")), Me)
        End If
        If ht.Contains("dbname") Then
            m_sDbName = CStr(ht("dbname"))
        End If
        ' Unlike the other keys, a missing selected_area clears the previous value instead of
        ' keeping it.
        If ht.Contains("selected_area") Then
            m_sSelectedArea = CStr(ht("selected_area"))
        Else
            m_sSelectedArea = ""
        End If
        If ht.Contains("enable_area") Then
            m_bEnableArea = CBool(ht("enable_area"))
        End If

        If ht.ContainsKey("verbose_api_data") Then
            m_bOverlyVerboseAPIData = CBool(ht("verbose_api_data"))
        End If


        If ht.Contains("enabledbconnection") Then
            m_bEnableDbConnection = CBool(ht("enabledbconnection"))
        End If
        ' Composed from the five database fields read above. If enabledbconnection is false, the
        ' string keeps whatever value it had.
        If m_bEnableDbConnection Then
            m_sZkTecoConnectionString = String.Format("Host={0};Port={1};Username={2};Password={3};Database={4}", m_sDbserver, m_sDbport, m_sDbuser, m_sDbpassword, m_sDbName)
        End If

        If ht.Contains("timezoneinfo") Then
            m_timezoneinfo = NullToString(ht("timezoneinfo"), "")
        End If

        If ht.ContainsKey("rest_timeout") Then
            m_iRESTTimeoutInSeconds = CInt(ht("rest_timeout"))
        End If


        If ht.ContainsKey("api_delay") Then
            m_iAPIDelayMS = CInt(ht("api_delay"))
        End If

        If ht.ContainsKey("page_size") Then
            ' Taken without conversion; the check below replaces zero or negative values with 100.
            m_iPageSize = ht("page_size")
        End If

        If ht.ContainsKey("get_photos") Then
            m_bGetPhotosInBulk = CBool(ht("get_photos"))
        End If

        If m_iPageSize <= 0 Then
            m_iPageSize = 100
        End If
        ' The registry code is stored under a key equal to the device serial number, so deviceNo
        ' must already have been read. A code found here lets push calls be signed without
        ' registering again.
        If ht.ContainsKey(m_sDeviceSerialNo) Then
            m_sRegistryCode = NullToString(ht(m_sDeviceSerialNo), "")
        End If
        tz = TimeZoneInfo.FindSystemTimeZoneById(m_timezoneinfo)
    End Sub


    ''' <summary>
    ''' Opens the setup form on the current settings table and the global database connection, and
    ''' returns the form's dialog result.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As DialogResult
        Dim frm As New frmZkTecoDataManager
        Return frm.ShowDataSetup(m_htSettings, g_dbConn)
    End Function


    ''' <summary>
    ''' Runs the outgoing and incoming activity passes according to the base class flags. It returns
    ''' True whatever either pass reports, so failures show up only in the logs.
    ''' </summary>
    Public Overrides Function UpdateActivities(sender As Object) As Boolean
        RaiseLoggedEvent("Activity Update Begin:  " & Now.ToLongTimeString, LOG_TYPE.ACTIONS)
        If m_bActivitiesToDM Then
            SendXPressEntryActivitiesToDM(sender)
        End If
        If m_bActivitiesFromDM Then
            GetActivitiesFromDM(m_sLastDMActivity)
        End If
        RaiseLoggedEvent("Activity Update Finish:  " & Now.ToLongTimeString, LOG_TYPE.ACTIONS)
        Return True
    End Function

    ''' <summary>
    ''' Checks connectivity with GetStatus, then loads groups, doors, readers and group-reader links
    ''' in that order, each step gated on the running Boolean result. lstUsers is the list that
    ''' collects doors: UpdateDoors fills it and UpdateReaders reads it to attach each reader to its
    ''' door.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
        RaiseLoggedEvent("Partial Table Update Begin:  " & Now.ToLongTimeString, LOG_TYPE.ACTIONS)
        Dim bRet As Boolean = GetStatus("")
        Dim lstUsers As New List(Of BaseData)
        Dim lstPictures As New List(Of BaseData)
        Dim lstGroups As New List(Of BaseData)
        'Need to update badges and groups before readers to make sure mapping is correct
        'Reader map is often used for both badges and readers
        If bRet Then
            bRet = UpdateGroups(lstGroups)
            If bRet Then
                ' UpdateDoors is asynchronous and is blocked on here. Its Boolean result is
                ' discarded, so bRet still reflects UpdateGroups when the reader step is reached.
                Task.Run(Async Function()
                             Await UpdateDoors(lstUsers)
                         End Function).Wait()
            End If
            If bRet Then
                bRet = UpdateReaders(lstUsers)
            End If
            If bRet Then
                bRet = UpdateGroupsReaders()
            End If
        End If
        RaiseLoggedEvent("Partial Table Update Finish:  " & Now.ToLongTimeString, LOG_TYPE.ACTIONS)
        Return bRet
    End Function

    ''' <summary>
    ''' A full update is the partial update followed by the paged user and badge sync.
    ''' usersAndBadgesRemoved receives id/external_id copies of every fetched user.
    ''' </summary>
    Public Overrides Function UpdateTables(sender As Object) As Boolean
        Dim bRet As Boolean = True
        Dim usersAndBadgesRemoved As New List(Of BaseData)
        RaiseLoggedEvent("Full Table Update Begin:  " & Now.ToLongTimeString, LOG_TYPE.ACTIONS)
        bRet = UpdatePartialTables(Me)
        If bRet Then
            bRet = UpdateUsersAndBadges(usersAndBadgesRemoved, False)
        End If
        RaiseLoggedEvent("Full Table Update Finish:  " & Now.ToLongTimeString, LOG_TYPE.ACTIONS)
        Return bRet
    End Function

    ''' <summary>
    ''' Probes the REST API with the largest-pin route, and any response that parses as JSON counts
    ''' as success; failures return False with sErr set. The route carries no access token, but
    ''' GetAPIDataAsObject adds it as a parameter. On success, when activities are sent to the
    ''' server, the heartbeat timer is initialized, so this runs again on every partial update and
    ''' area lookup.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False
        Dim bRestDataStatus As Boolean = False
        Dim sAPIRoute As String = "/api/person/getLargestPin?"

        Try
            Dim jsonResponse As JObject = GetAPIDataAsObject(sAPIRoute)
            If jsonResponse IsNot Nothing Then
                bRestDataStatus = True
            End If

            If bRestDataStatus Then
                ' User/pass for deviceno are correct, continue
                bRet = True
                If m_bActivitiesToDM Then
                    ZkTecoHeartbeatManager.InitializeTimer(Me)
                End If
            Else
                bRet = False
                sErr = "cannot retrieve api data!"
            End If
        Catch ex As Exception
            bRet = False
            sErr = ex.Message
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Tests the PostgreSQL connection string by opening and closing a connection. On failure, the
    ''' error text goes to sErr and to the database log.
    ''' </summary>
    Public Function GetDBConnection(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False
        Try
            Dim conn = New NpgsqlConnection(m_sZkTecoConnectionString)
            conn.Open()
            conn.Close()
            bRet = True
        Catch ex As Exception
            bRet = False
            sErr = ex.Message
            Logging.DatabaseLogger.AddToDatabaseLog(ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR, LOG_SOURCE.API)
        End Try
        Return bRet
    End Function


    ''' <summary>
    ''' Reads the first page of up to 100 access levels and maps each to a group. Removal detection
    ''' runs only when the reply contained a data array, so a failed request does not compute
    ''' removals from an empty list. Updates are raised only when groups were read.
    ''' </summary>
    Private Function UpdateGroups(ByRef lstGroups As List(Of BaseData)) As Boolean
        Dim bRet As Boolean = True

        Try
            Dim jsonResponse As JObject = GetAPIDataAsObject($"/api/accLevel/list?access_token={m_accesstoken}&pageNo=1&pageSize=100")

            If jsonResponse IsNot Nothing AndAlso jsonResponse.ContainsKey("data") Then
                Dim levelRecords As JArray = CType(jsonResponse("data"), JArray)

                If levelRecords.Count > 0 Then
                    For Each level As JObject In levelRecords
                        Dim group As GroupData = MapGroupData(level)
                        If group IsNot Nothing Then
                            lstGroups.Add(group)
                        End If
                    Next
                End If

            Else
                bRet = False
            End If

            If bRet Then
                Dim lstDeleted As List(Of BaseData) = GetDeletedRecords("groups", lstGroups, True, Nothing)
                If lstDeleted.Count > 0 Then
                    RaiseGroupsRemoved(lstDeleted)
                End If
            End If
            If lstGroups.Count > 0 Then
                RaiseGroupsUpdated(lstGroups)
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Error in fetching groups:  " + ex.Message, LOG_TYPE.ACTIONS)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Reads doors straight from the server's acc_door table rather than the REST API. The result
    ''' depends only on whether any door was read: a query error is logged, and the empty list then
    ''' gives False, which also skips removal detection. lstDoors is the caller's list, so the doors
    ''' collected here are what UpdateReaders later links readers to.
    ''' </summary>
    Private Async Function UpdateDoors(lstDoors As List(Of BaseData)) As Task(Of Boolean)
        Dim bRet As Boolean = False
        Dim sSQL As String = "SELECT id,company_id,door_no,name,dev_id FROM acc_door"
        Try
            Using conn As New NpgsqlConnection(m_sZkTecoConnectionString)
                Await conn.OpenAsync()
                Using dr As NpgsqlDataReader = Await New NpgsqlCommand(sSQL, conn).ExecuteReaderAsync()
                    Do While Await dr.ReadAsync()
                        Dim doorData As DoorData = MapDoors(dr)
                        If doorData IsNot Nothing Then
                            lstDoors.Add(doorData)
                        End If
                    Loop
                End Using
            End Using
        Catch ex As Exception
            RaiseLoggedEvent("Error in fetching doors : " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
            bRet = False
        End Try

        If lstDoors.Count > 0 Then
            ' The column-name list is passed alongside the door records; UpdateReaders raises the
            ' same doors again later with only the two zone columns named.
            RaiseDoorsUpdated(lstDoors, New List(Of String)(New String() {"zone_1_id", "zone_2_id", "external_entry_reader_id", "external_exit_reader_id"}))
            bRet = True
        Else
            bRet = False
        End If

        If bRet Then
            Dim lstDeleted As List(Of BaseData) = GetDeletedRecords("doors", lstDoors, True, Nothing)
            If lstDeleted.Count > 0 Then
                RaiseDoorsRemoved(lstDeleted)
                ' Clearing also empties the caller's list, so in a run where some door was
                ' removed, UpdateReaders finds no door to link readers to.
                lstDoors.Clear()
            End If
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Loads the door mappings so each reader's doorId resolves to a local door id. This has to run
    ''' after UpdateDoors. The first reader of a door in lstDoors becomes its entry reader, the next its exit reader.
    ''' </summary>
    Private Function UpdateReaders(lstDoors As List(Of BaseData)) As Boolean

        Dim bRet As Boolean = True
        Dim lstReaders As New List(Of BaseData)
        Dim htdoors As New Hashtable
        Try
            'only Readers table has the location reference
            Dim jsonResponse As JObject = GetAPIDataAsObject($"api/reader/accList?access_token={m_accesstoken}&pageNo=1&pageSize=100")

            If jsonResponse IsNot Nothing AndAlso jsonResponse.ContainsKey("data") Then
                ' Built before the loop so MapReaders can turn each reader's doorId into a local
                ' door id. The key is the door external id (prefix plus acc_door id), the same way
                ' MapDoors builds it.
                htdoors = GetTableMappingsIntoHashTable("doors", "external_id", False, Nothing, Nothing)
                Dim readersRecords As JArray = CType(jsonResponse("data"), JArray)

                If readersRecords.Count > 0 Then
                    For Each reader As JObject In readersRecords
                        Dim readerData As ReaderData = MapReaders(reader, htdoors)
                        ' Matches the reader's external_data_2 (prefix plus doorId) against the
                        ' door external ids from UpdateDoors. The readerData check inside the
                        ' lambda keeps a null reader from being dereferenced.
                        Dim door As BaseData = lstDoors.FirstOrDefault(Function(d) readerData IsNot Nothing AndAlso d.external_id = readerData.external_data_2)
                        ' A door's first reader in API order becomes its entry reader, and every
                        ' later one becomes an exit reader. For example, readers A, B and C on
                        ' door 7 give A an entry dependency and both B and C exit dependencies.
                        If door IsNot Nothing Then readerData.lstDependencies.Add(New BaseDataDependency(If(lstReaders.Any(Function(r) CType(r, ReaderData).external_data_2 = readerData.external_data_2), "external_exit_reader_id", "external_entry_reader_id"), door))
                        If readerData IsNot Nothing Then
                            lstReaders.Add(readerData)
                        End If
                    Next
                End If
            Else
                bRet = False
            End If
        Catch ex As Exception
            bRet = False
            'send the error
            Logging.DatabaseLogger.AddToDatabaseLog("Error in Update Readers : " & ex.Message, LOG_TYPE.ERROR, LOG_SOURCE.API)
        End Try
        ' Removal detection is skipped after a failed read, so an API failure does not compare the
        ' stored readers against an empty list.
        If bRet Then
            Dim lstDeleted As List(Of BaseData) = GetDeletedRecords("readers", lstReaders, True, Nothing)
            If lstDeleted.Count > 0 Then
                RaiseReadersRemoved(lstDeleted)
            End If
        End If
        If lstReaders.Count > 0 Then
            RaiseReadersUpdated(lstReaders)
            ' Collects each distinct door referenced by a reader dependency and raises it again
            ' with only the zone columns named, after the readers have been raised.
            Dim lstLinked = lstReaders.SelectMany(Function(r) r.lstDependencies.Select(Function(d) d.data)).Distinct().ToList()
            If lstLinked.Count > 0 Then RaiseDoorsUpdated(lstLinked, New List(Of String)(New String() {"zone_1_id", "zone_2_id"}))
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Builds group-reader links from the server's acc_level_door table: for each level-door row it
    ''' finds the local readers whose external_data_2 is the prefix plus that door_id, and maps one
    ''' link per reader. The local door and group mappings are loaded first on one local connection;
    ''' a failure there is swallowed and leaves the mappings empty. The level-door read sits inside
    ''' a loop over htDoors entries, so with no mapped local doors nothing is read and the result is
    ''' False.
    ''' </summary>
    Private Function UpdateGroupsReaders() As Boolean
        Dim bRet As Boolean = False
        Dim htAccLevels As New Hashtable
        Dim htDoors As New Hashtable
        Dim htGroups As New Hashtable
        Dim conn As Common.DbConnection = Nothing
        Dim lstGroupsReaders As New List(Of BaseData)
        Dim drReaders As New DataTable
        Try
            conn = g_dbConn.CreateDbConnection("")
            conn.Open()
            htDoors = GetTableMappingsIntoHashTable("doors", "external_id", False, conn, Nothing)
            GetTableMappingsIntoHashTable("readers", "external_data_2", False, conn, Nothing)
            htGroups = GetTableMappingsIntoHashTable("groups", "external_id", False, conn, Nothing)
            drReaders = g_dbConn.GetDataTableBySQL(sSQLReadersXPE, conn, Nothing, "")
        Catch ex As Exception

        Finally
            conn.Close()
            conn.Dispose()
        End Try

        For Each lvl As DictionaryEntry In htDoors
            Dim dr As NpgsqlDataReader = Nothing
            Try
                Dim sSQL As String = "SELECT id,level_id,door_id FROM acc_level_door"
                Using datasource = New NpgsqlConnection(m_sZkTecoConnectionString)
                    datasource.Open()
                    dr = New NpgsqlCommand(sSQL, datasource).ExecuteReader()
                    If dr IsNot Nothing AndAlso dr.HasRows Then

                        Do While dr.Read()
                            ' For example, an acc_level_door row with door_id 9 selects local
                            ' readers whose external_data_2 is the prefix followed by 9, which is
                            ' the value MapReaders stores from the reader's doorId. Quotes are
                            ' doubled before the value is embedded.
                            Dim sDRREadersSQL As String = "select id, external_id, external_data, name from readers where external_id is not null and external_data_2 = '" + (GetExternalIDPrefix() + NullToString(dr("door_id"), "")).Replace("'", "''") + "'"
                            drReaders = g_dbConn.GetDataTableBySQL(sDRREadersSQL, Nothing, Nothing, "")

                            If drReaders IsNot Nothing AndAlso drReaders.Rows.Count > 0 Then
                                For Each drReader As DataRow In drReaders.Rows
                                    ' Each local reader found yields one link. Row id 12 for level
                                    ' 5 with local readers 40 and 41 gives external ids
                                    ' prefix12_40 and prefix12_41, both with the group mapped from
                                    ' prefix5.
                                    Dim GroupReaderData As GroupReaderData = MapGroupsReaders(dr, drReader, htGroups, htDoors)
                                    If GroupReaderData IsNot Nothing Then
                                        lstGroupsReaders.Add(GroupReaderData)
                                    End If
                                Next
                            End If
                        Loop
                    End If
                End Using
                bRet = True
            Catch ex As Exception
                Logging.DatabaseLogger.AddToDatabaseLog("Error in fetching groups_readers : " & ex.Message, LOG_TYPE.ERROR, LOG_SOURCE.API)
                bRet = False
            Finally
                If dr IsNot Nothing Then
                    dr.CloseAsync()
                End If
            End Try
        Next

        ' A run with no links returns False and skips removal detection, so stored links are left
        ' alone when nothing was read.
        If lstGroupsReaders.Count > 0 Then
            RaiseGroupsReadersUpdated(lstGroupsReaders)
            bRet = True
        Else
            bRet = False
        End If

        If bRet Then
            Dim lstDeletedRecords As List(Of BaseData) = GetDeletedRecords("groups_readers", lstGroupsReaders, True, Nothing)
            If lstDeletedRecords.Count > 0 Then
                'mapaccleveldoor returns null if there is no group_id or reader_id
                'in both the cases we need to unassign the groupsreaders from xPress Entry
                RaiseGroupsReadersRemoved(lstDeletedRecords)
            End If
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Pages through persons and, for each one, maps a user, a badge, an optional photo and one
    ''' group link per access level. Each kind is raised as soon as a page is done, so only one page
    ''' is held in full; copies holding just id and external_id accumulate across pages and feed
    ''' removal detection at the end. iPageSize doubles as the loop flag, set to 0 by an empty page
    ''' or a failed request. With page size 100 and 250 persons, pages 1 to 3 return 100, 100 and
    ''' 50, and page 4 returns none and ends the loop.
    ''' </summary>
    Private Function UpdateUsersAndBadges(lstMainUsers As List(Of BaseData), Optional bPartial As Boolean = False) As Boolean
        Dim bRet As Boolean = True
        Dim userResponse As JObject = Nothing
        Dim lstBadges As New List(Of BaseData)
        Dim lstGroupsUsersData As New List(Of BaseData)
        Dim lstPictureData As New List(Of BaseData)
        Dim htGroups As New Hashtable
        Dim iPageSize As Integer = m_iPageSize
        Dim iPageNumber As Integer = 0
        Dim userRecordsFetched As Integer = 0
        Dim lstGroupsUsers As New List(Of String)
        Dim lstDeleted As New List(Of BaseData)
        Try
            htGroups = GetTableMappingsIntoHashTable("groups", "external_id", False, Nothing, Nothing)
            Dim lstUsers As New List(Of BaseData)
            Dim lstBadgesInner As New List(Of BaseData)
            Dim lstGroupsUsersInner As New List(Of BaseData)
            Dim lstPictureDataInner As New List(Of BaseData)
            Do While iPageSize > 0
                iPageNumber += 1
                ' The delay applies only while the page number is below the page size. With the
                ' default of 100, pages 1 to 99 wait m_iAPIDelayMS and later pages do not.
                If iPageNumber < iPageSize Then

                    If m_iAPIDelayMS > 0 Then
                        Thread.Sleep(m_iAPIDelayMS)
                    End If
                End If
                Dim sAPIRoute As String = $"api/person/list?pageNo={iPageNumber}&pageSize={m_iPageSize}&access_token={m_accesstoken}"

                If m_bGetPhotosInBulk Then
                    'Check the photoStatus field
                    sAPIRoute = sAPIRoute & "&PhotoStatus=True"
                End If

                ' The area id is sent to the server as authAreaId only when area filtering is on
                ' and an area is chosen; the records are filtered again below.
                If m_bEnableArea AndAlso Not String.IsNullOrWhiteSpace(m_sSelectedArea) Then
                    sAPIRoute = sAPIRoute & "&authAreaId=" & m_sSelectedArea
                End If

                userResponse = GetAPIDataAsObject(sAPIRoute)
                If userResponse IsNot Nothing AndAlso userResponse.ContainsKey("data") AndAlso userResponse("data") IsNot Nothing Then
                    Dim userRecords As JArray = TryCast(userResponse("data"), JArray)
                    Dim filteredUsers As List(Of JToken) = Nothing


                    If userRecords IsNot Nothing Then
                        'Filter
                        If m_bEnableArea Then
                            filteredUsers = userRecords.Where(
                                Function(user)
                                    Return user("authAreaId")?.ToString() = m_sSelectedArea
                                End Function).ToList()
                        Else
                            filteredUsers = userRecords.ToList()
                        End If

                        For Each user As JObject In filteredUsers
                            ' Counts persons that passed the filter across all pages; removal
                            ' detection below runs only when this is above zero.
                            userRecordsFetched += 1

                            Dim userdata As BaseData = MapUser(user)
                            If userdata IsNot Nothing Then
                                lstUsers.Add(userdata)

                                ' Every mapped person gets a badge, even without a card number, in
                                ' which case badge_no is empty. The user_id dependency ties the
                                ' badge, the photo and each group link to this user.
                                Dim badgeData As BadgeData = MapBadges(user)
                                If badgeData IsNot Nothing Then
                                    lstBadgesInner.Add(badgeData)
                                    userdata.lstDependencies.Add(New BaseDataDependency("user_id", badgeData, ""))
                                End If

                                If user.ContainsKey("personPhoto") AndAlso Not String.IsNullOrEmpty(NullToString(user("personPhoto"), "")) Then
                                    Dim pictureData As PictureData = MapPictureData(user)
                                    If pictureData IsNot Nothing Then
                                        lstPictureDataInner.Add(pictureData)
                                        userdata.lstDependencies.Add(New BaseDataDependency("user_id", pictureData, ""))
                                    End If
                                End If

                                ' accLevelIds is a comma list; for example, 3,5 gives two group
                                ' links. An empty value splits into one empty string, which
                                ' MapGroupsUsers turns into Nothing, so the Count check always
                                ' passes.
                                Dim aLevels = NullToString(user("accLevelIds"), "").Split(","c)
                                If aLevels.Count > 0 Then
                                    For Each s In aLevels
                                        'Groups user
                                        Dim groupUsersData As BaseData = MapGroupsUsers(s, userdata.external_id, htGroups)
                                        If groupUsersData IsNot Nothing Then
                                            lstGroupsUsersInner.Add(groupUsersData)
                                            userdata.lstDependencies.Add(New BaseDataDependency("user_id", groupUsersData, ""))
                                        End If
                                    Next
                                End If
                            End If
                        Next
                        'an empty page means there are no more records
                        If userRecords.Count = 0 Then
                            iPageSize = 0
                        End If
                    Else
                        RaiseLoggedEvent("userRecords is nothing for page  : " & iPageNumber, LOG_TYPE.ACTIONS)
                        iPageSize = 0
                    End If
                Else
                    RaiseLoggedEvent("userRecords is nothing for page  : " & iPageNumber, LOG_TYPE.ACTIONS)
                    iPageSize = 0
                End If
                ' Only id and external_id are copied into lstMainUsers before the full records are
                ' raised and cleared. These copies are what removal detection compares, and they
                ' outlive the per-page lists.
                If lstUsers.Count > 0 Then
                    For Each user In lstUsers
                        Dim newuser As New BaseData
                        newuser.id = user.id
                        newuser.external_id = user.external_id
                        lstMainUsers.Add(newuser)
                    Next
                    RaiseUsersUpdated(lstUsers, Nothing)
                    RaiseLoggedEvent("Users added : " & lstUsers.Count, LOG_TYPE.ACTIONS)
                    lstUsers.Clear()
                End If

                If lstPictureDataInner.Count > 0 Then
                    For Each pic In lstPictureDataInner
                        Dim newpic As New BaseData
                        newpic.id = pic.id
                        newpic.external_id = pic.external_id
                        lstPictureData.Add(newpic)
                    Next
                    RaisePicturesUpdated(lstPictureDataInner)
                    RaiseLoggedEvent("Pictures added : " & lstPictureDataInner.Count, LOG_TYPE.ACTIONS)
                    lstPictureDataInner.Clear()
                End If

                If lstBadgesInner.Count > 0 Then
                    For Each badgedata In lstBadgesInner
                        Dim newbadge As New BaseData
                        newbadge.id = badgedata.id
                        newbadge.external_id = badgedata.external_id
                        lstBadges.Add(newbadge)
                    Next
                    RaiseBadgesUpdated(lstBadgesInner)
                    RaiseLoggedEvent("Badges added : " & lstBadgesInner.Count, LOG_TYPE.ACTIONS)
                    lstBadgesInner.Clear()
                End If

                If lstGroupsUsersInner.Count > 0 Then
                    For Each groupuserdata In lstGroupsUsersInner
                        Dim newgroupuser As New BaseData
                        newgroupuser.id = groupuserdata.id
                        newgroupuser.external_id = groupuserdata.external_id
                        lstGroupsUsersData.Add(newgroupuser)
                    Next

                    RaiseGroupsUsersUpdated(lstGroupsUsersInner)
                    RaiseLoggedEvent("GroupsUsers added : " & lstGroupsUsersInner.Count, LOG_TYPE.ACTIONS)
                    lstGroupsUsersInner.Clear()
                End If

            Loop
            RaiseLoggedEvent("TOTAL NO OF USERS FETCHED : " & lstMainUsers.Count, LOG_TYPE.ACTIONS)
            ' Removals are computed only when at least one person was read, so an empty or failed
            ' first page does not mark stored users, badges, group links or pictures as removed.
            ' Each kind is compared with the copies collected over all pages.
            If bRet AndAlso userRecordsFetched > 0 Then
                lstDeleted = GetDeletedRecords("users", lstMainUsers, True, Nothing)
                If lstDeleted IsNot Nothing AndAlso lstDeleted.Count > 0 Then
                    RaiseUsersRemoved(lstDeleted)
                End If
                lstDeleted = GetDeletedRecords("badges", lstBadges, True, Nothing)
                If lstDeleted IsNot Nothing AndAlso lstDeleted.Count > 0 Then
                    RaiseBadgesRemoved(lstDeleted)
                End If
                lstDeleted = GetDeletedRecords("groups_users", lstGroupsUsersData, True, Nothing)
                If lstDeleted IsNot Nothing AndAlso lstDeleted.Count > 0 Then
                    RaiseGroupsUsersRemoved(lstDeleted)
                End If
                lstDeleted = GetDeletedRecords("pictures", lstPictureData, True, Nothing)
                If lstDeleted IsNot Nothing AndAlso lstDeleted.Count > 0 Then
                    RaisePicturesRemoved(lstDeleted)
                End If
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get Users Data " & ex.Message, LOG_TYPE.ERROR)
        End Try

        Return bRet

    End Function


    'Get activities from ZKTECO
    Public Function GetActivitiesFromDM(sLastUpdate As String) As Boolean
        'Initialization
        Dim bRet As Boolean = True
        Try
            'Check LastSync to 1 days ago, if so change to 1 days before.
            'Reason: Device starts to get events from ... minutes ago in first sync and every sync after that
            If m_dtLastActivitySync < DateTime.UtcNow.AddDays(-1) Then
                m_dtLastActivitySync = DateTime.UtcNow.AddDays(-1)
            End If

            'As there are missing events we will always start from m_iMinNumHours ago or the last event update, depending on which one is older
            Dim dtLastEventUpdateAdjusted As DateTime = m_dtLastActivitySync
            ' The window starts at whichever is older: the last sync or m_iMinNumHours before now.
            ' A last sync 30 minutes ago still starts 4 hours back, while one 10 hours ago starts
            ' 10 hours back, and the day clamp above caps the window at 24 hours.
            Dim dt12HoursAgo As DateTime = DateTime.UtcNow.AddHours(-1 * m_iMinNumHours)
            If dtLastEventUpdateAdjusted >= dt12HoursAgo Then dtLastEventUpdateAdjusted = dt12HoursAgo


            'ZKTeco - Format to Returning Time format
            Dim sLastEventUpdateAdjusted As String = dtLastEventUpdateAdjusted.ToString("dd-MM-yyyy HH:mm:ss")
            Dim jsonResponse As JObject = Nothing

            ' All transactions since the window start are requested in a single call with
            ' pageSize=0. Overlapping windows deliver the same events again, and
            ' checkDuplicateMessage filters those out per record.
            jsonResponse = GetAPIDataAsObject($"/api/transaction/list?pageNo=1&pageSize=0&startDate={sLastEventUpdateAdjusted}")

            ' A null reply leaves the result True; GetAPIDataAsObject has already logged the
            ' failure.
            If jsonResponse IsNot Nothing Then
                bRet = AddMessage(jsonResponse)
            End If
        Catch ex As Exception
            bRet = False
            Logging.DatabaseLogger.AddToDatabaseLog("Error in GetActivities from Data Manager : " & ex.Message, LOG_TYPE.ERROR, LOG_SOURCE.API)
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Passes each transaction in the reply through ProcessMessage and raises the mapped activities
    ''' together, and only when activities from the server are enabled. Each call overwrites bRet,
    ''' so whether the batch is raised depends on the last record's result. The last_activity
    ''' setting is updated for any non-empty batch.
    ''' </summary>
    Private Function AddMessage(jsonResponse As JObject) As Boolean
        Dim bRet As Boolean = True
        Dim lstActivities As New List(Of BaseData)
        Dim iLastEventID As Integer = -1

        'Loop thru all events
        Dim records As JArray = CType(jsonResponse("data"), JArray)
        Try
            If records IsNot Nothing AndAlso records.Count > 0 Then
                For Each message As JObject In records
                    bRet = ProcessMessage(message, lstActivities, iLastEventID)
                    'Track the latest lastEventID added
                    If iLastEventID > m_iLastActivityID Then m_iLastActivityID = iLastEventID
                Next

                'Update last activity sync and lastEvent ID
                m_htSettings("last_activity") = m_iLastActivityID
                RaiseTableStateChangedFromDataManager("last_activity", m_iLastActivityID)
            End If

            'Raise Activity events
            If bRet AndAlso lstActivities.Count > 0 AndAlso m_bActivitiesFromDM Then
                RaiseActivitiesAdded(lstActivities)
                RaiseLoggedEvent("Activities Added", LOG_TYPE.ACTIONS)
            End If
        Catch ex As Exception
            bRet = False
            Logging.DatabaseLogger.AddToDatabaseLog("Error in mapping message : " & ex.Message, LOG_TYPE.ERROR, LOG_SOURCE.API)
        End Try
        lstActivities.Clear()

        Return bRet
    End Function

    ''' <summary>
    ''' Handles one transaction: it opens a local connection, loads the prefixed badges and the
    ''' door-reader table, and drops the message if checkDuplicateMessage reports it, returning True
    ''' without adding anything. The connection is closed in Finally before mapping, and both tables
    ''' are reloaded for every message in the batch. If loading fails, the result becomes False but
    ''' mapping still runs, with Nothing for any table not loaded.
    ''' </summary>
    Public Function ProcessMessage(jsonResponse As JObject, ByRef lstActivities As List(Of BaseData), ByRef iLastEventID As Integer) As Boolean
        Dim bRet As Boolean = True
        Dim conn As Common.DbConnection = Nothing
        Dim iPageSize As Integer = m_iPageSize + 1
        Dim htGroups As New Hashtable
        Dim htDoors As New Hashtable
        Dim dtDoors As DataTable = Nothing
        Dim dtBadges As DataTable = Nothing

        Try
            conn = g_dbConn.CreateDbConnection("")
            conn.Open()
            ' The LIKE pattern with wildcards on both sides keeps badges whose external id
            ' contains the prefix, such as those MapBadges creates.
            Dim sSQL = "Select external_id, id, user_id, badge_no FROM badges WHERE ISNULL(external_id,'') <> '' AND external_id LIKE '%" & GetExternalIDPrefix() & "%'"
            dtBadges = g_dbConn.GetDataTableBySQL(sSQL, conn, Nothing, "")
            dtDoors = g_dbConn.GetDataTableBySQL(sSQLReadersXPE, conn, Nothing, "")
            If checkDuplicateMessage(jsonResponse, conn) Then
                Return bRet
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Error In UpdateActivities:" & ex.Message, LOG_TYPE.ERROR)
        Finally
            If conn IsNot Nothing Then
                If conn.State <> ConnectionState.Closed Then
                    conn.Close()
                    conn.Dispose()
                End If
                conn = Nothing
            End If
        End Try

        Try
            Dim activityData As BaseData = MapActivityData(jsonResponse, dtBadges, dtDoors)
            If activityData IsNot Nothing Then
                lstActivities.Add(activityData)
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Error In Mapping Activities:" & ex.Message, LOG_TYPE.ERROR)
        End Try
        Return bRet
    End Function
    ''' <summary>
    ''' Treats a transaction as already stored when it has no card number, when a badge activity
    ''' with the composed external id exists, or when one with the same badge number and UTC
    ''' timestamp exists. Because a missing card number returns True, card-less events are dropped
    ''' rather than mapped.
    ''' </summary>
    Private Function checkDuplicateMessage(message As JObject, ByVal conn As Common.DbConnection) As Boolean
        Dim bDuplicate As Boolean = False
        Dim dtAccessTime As DateTime = NullToDate(message("eventTime"))

        'extract activity details from JSON response
        Dim sReaderName As String = NullToString(message("readerName"), "")

        Dim sCardNumber As String = NullToString(message("cardNo"), "")
        If String.IsNullOrEmpty(sCardNumber) Then
            bDuplicate = True
            Return bDuplicate
        End If


        ' eventTime is taken as a time in the configured zone (tz) and converted to UTC here, as
        ' MapActivityData converts the same field, so changing either side changes which stored
        ' rows match.
        Dim timeStampLocal As DateTime = TimeZoneInfo.ConvertTimeToUtc(dtAccessTime, tz)
        Dim ticksVal As Long = NullToDate(timeStampLocal).Ticks

        ' For example, card 1234 at reader Gate A with UTC ticks T gives 1234_T_Gate A.
        ' MapActivityData builds its external id from the same three parts with the prefix in
        ' front.
        Dim sExternleID As String = sCardNumber & "_" & ticksVal & "_" & sReaderName
        Dim dr As DataTable
        Dim sSQLExternalId As String = "SELECT * FROM badge_activities WHERE deleted_at IS NULL AND external_id = '" & sExternleID.Replace("'", "''") & "'"

        dr = g_dbConn.GetDataTableBySQL(sSQLExternalId, conn, Nothing, "")
        If dr IsNot Nothing AndAlso dr.Rows.Count > 0 Then
            bDuplicate = True
            RaiseLoggedEvent("ZkTeco Event Already Existing in badge_activities:  ", LOG_TYPE.ACTIONS)
            Return bDuplicate
        End If

        ' The second check matches on badge_no and on the UTC timestamp formatted with up to seven
        ' fractional digits, the F specifiers dropping trailing zeros.
        If g_dbConn.ExecuteScalarQuery("SELECT id from badge_activities where badge_no='" & sCardNumber.Replace("'", "''") & "' AND timestamp='" & Format(NullToDate(timeStampLocal), "yyyy-MM-dd HH:mm:ss.FFFFFFF") & "'", "", conn, Nothing, "") > 0 Then
            bDuplicate = True
        End If

        Return bDuplicate
    End Function

    ''' <summary>
    ''' Builds a badge activity from one transaction. The badge row is found by card number to fill
    ''' the user and badge ids, and the reader name is matched first against exit readers and then
    ''' against entry readers to fill the reader, door and zones. The event time is converted from
    ''' the configured zone to UTC, and its ticks become part of the external id. Any exception
    ''' returns Nothing, and ProcessMessage then adds nothing.
    ''' </summary>
    Public Function MapActivityData(ByVal jsonObject As JObject, dtBadges As DataTable, dtReaders As DataTable) As BaseData
        Try

            Dim activityData As BadgeActivityData = Nothing
            If jsonObject IsNot Nothing Then
                activityData = New BadgeActivityData()
                Dim sCardNumber As String = NullToString(jsonObject("cardNo"), "")
                Dim sUserName As String = NullToString(jsonObject("name"), "") & " " & NullToString(jsonObject("lastName"), "")
                Dim sReader As String = NullToString(jsonObject("readerName"), "")

                If dtBadges IsNot Nothing Then
                    Dim sQuery As String = "badge_no = '" & sCardNumber.Replace("'", "''") & "'"

                    Dim drBadges As DataRow() = dtBadges.Select(sQuery)
                    If drBadges.Length > 0 Then
                        activityData.user_id = CInt(drBadges(0)("user_id"))
                        activityData.badge_id = CInt(drBadges(0)("id"))
                    End If
                End If
                activityData.user_name = sUserName
                If dtReaders IsNot Nothing Then
                    ' Exit readers are tried first, and a hit means movement from zone_2 into
                    ' zone_1; an entry-reader hit below means zone_1 into zone_2. When neither
                    ' matches, the ids keep their defaults.
                    Dim sQuery As String = "exitReaderName = '" & sReader.Replace("'", "''") & "'"
                    Dim drReaders As DataRow() = dtReaders.Select(sQuery)
                    If drReaders.Length > 0 Then
                        activityData.reader_id = NullToInteger(drReaders(0)("exitReaderId"), -1)
                        activityData.door_id = NullToInteger(drReaders(0)("doorId"), -1)

                        activityData.zone_start_id = NullToInteger(drReaders(0)("zone_2_id"), -1)
                        activityData.zone_end_id = NullToInteger(drReaders(0)("zone_1_id"), -1)
                        activityData.zone_start_name = NullToString(drReaders(0)("zone_2_name"), "")
                        activityData.zone_end_name = NullToString(drReaders(0)("zone_1_name"), "")

                    Else
                        'Cannot find exit reader, search for entry reader
                        sQuery = "entryReaderName = '" & sReader.Replace("'", "''") & "'"
                        drReaders = dtReaders.Select(sQuery)
                        If drReaders.Length > 0 Then
                            activityData.reader_id = NullToInteger(drReaders(0)("entryReaderId"), -1)
                            activityData.door_id = NullToInteger(drReaders(0)("doorId"), -1)
                            activityData.zone_start_id = NullToInteger(drReaders(0)("zone_1_id"), -1)
                            activityData.zone_end_id = NullToInteger(drReaders(0)("zone_2_id"), -1)
                            activityData.zone_start_name = NullToString(drReaders(0)("zone_1_name"), "")
                            activityData.zone_end_name = NullToString(drReaders(0)("zone_2_name"), "")

                        End If
                    End If
                    ' A missing or non-positive end zone becomes -1 and marks the activity to skip
                    ' occupancy updates.
                    If activityData.zone_end_id <= 0 Then
                        activityData.zone_end_id = -1
                        activityData.ignore_occupancy_update = True
                        RaiseLoggedEvent("Map Activity: Card " & activityData.badge_no & " Ignore Empty Area", LOG_TYPE.DEBUG)
                    End If
                Else
                    RaiseLoggedEvent("Cannot map reader!!", LOG_TYPE.ACTIONS)
                End If
                activityData.badge_no = sCardNumber

                activityData.notes = NullToString(jsonObject("eventName"), "")


                ' Here eventTime is read as a time in tz and converted to UTC for the stored timestamp.
                Dim timeStampLocal As DateTime = TimeZoneInfo.ConvertTimeToUtc(
                        NullToDate(NullToString(jsonObject("eventTime"), "")),
                        tz
                    )

                activityData.timestamp = timeStampLocal

                activityData.external_data = CStr(jsonObject("id"))

                'externalID
                activityData.external_id = GetExternalIDPrefix() & sCardNumber & "_" & activityData.timestamp.Ticks & "_" & sReader

                Dim bUpdateLastEvent As Boolean = False

                Dim eventNumber As Integer = NullToInteger(jsonObject("eventNumber"), -1)
                ' Event numbers 0–20 and 200–253 count as granted and 21–99 as denied; 20 already
                ' matches the first range. Any other number, such as 150 or -1, leaves
                ' entry_granted at its default. For example, eventNumber 23 sets it to False.
                If (eventNumber >= 0 AndAlso eventNumber <= 20) OrElse (eventNumber >= 200 AndAlso eventNumber <= 253) Then
                    activityData.entry_granted = True
                ElseIf eventNumber >= 20 AndAlso eventNumber <= 99 Then
                    activityData.entry_granted = False
                End If

                ' The last-activity marker only moves forward: it is stored in DMTF format through
                ' ManagementDateTimeConverter and converted back before comparing, so an older
                ' event later in the batch does not lower it.
                If m_sLastDMActivity = "" OrElse activityData.timestamp > ManagementDateTimeConverter.ToDateTime(m_sLastDMActivity) Then
                    'Update last activity sync and lastEvent ID
                    m_sLastDMActivity = ManagementDateTimeConverter.ToDmtfDateTime(activityData.timestamp)

                    bUpdateLastEvent = True
                End If
                If bUpdateLastEvent Then
                    m_htSettings("dm_last_activity") = m_sLastDMActivity
                    RaiseTableStateChangedFromDataManager("dm_last_activity", m_sLastDMActivity)
                End If


            End If
            Return activityData
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Sends one local activity to the device push endpoint as an rtlog record. For badge
    ''' activities the door row decides direction and reader: if the door's zone_2 equals the
    ''' activity's end zone, the move counts as entering through the entry reader; otherwise it
    ''' counts as exiting through the exit reader. The reader, user and badge rows then supply the
    ''' pin, card number and verify type, and the body is posted with an MD5 token. Missing rows
    ''' give PERMANENT_FAILURE, a null query result gives DB_FAIL, and socket errors give
    ''' COMMS_FAIL.
    ''' </summary>
    Public Overrides Function AddActivity(ByVal activityData As ActivityData, sender As Object, ByRef sErr As String,
                    Optional conn As Common.DbConnection = Nothing, Optional trans As Common.DbTransaction = Nothing) As ACTIVITY_RESULT
        RaiseLoggedEvent("Sending Activity", LOG_TYPE.ACTIONS)

        Dim stRet As ACTIVITY_RESULT

        stRet = ACTIVITY_RESULT.FAILURE
        Dim sReaderExtId As String = activityData.reader_id.ToString()
        Dim sReaderName As String = activityData.reader_name
        Dim iFacilityCode As Integer = 0
        Dim iCardNumber As ULong = 0
        Dim sUserName As String = NullToString(activityData.user_name, "")
        Dim sUserExtID As String = ""
        Dim sBadgeExtID As String = ""
        Dim sEmployeeNo As String = ""
        ' The stored UTC timestamp is converted back to the configured zone, and this local time
        ' goes into both the body and the token.
        Dim dtAccessTime As DateTime = TimeZoneInfo.ConvertTimeFromUtc(activityData.timestamp, tz)
        Dim bIsMuster As Boolean = False
        Dim sSQL As String = ""
        Dim iBadgeType As Integer = 0
        Dim eventResult As Integer
        Dim iVerifyType As Integer = 200
        Dim sDeviceID As String = ""
        Dim sDoorName As String = ""
        Try
            bIsMuster = TypeOf activityData Is MusterActivityData

            '------------------------------------------------------------------------------------------------
            'XPressEntry does not have the Door with exit in the activity so just log false here
            'This would be used in the getActivity() part not the sendactivity
            'XPE usually send the exit door but if not found it sends the entry door

            If TypeOf activityData Is BadgeActivityData Then
                ' door_id is concatenated as an integer, and exactly one door row must come back.
                sSQL = "SELECT * from doors where id=" & activityData.door_id
                RaiseLoggedEvent("DB Query: " & sSQL, LOG_TYPE.DEBUG)
                Dim drDoors As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans, "")

                If drDoors Is Nothing Then
                    Return ACTIVITY_RESULT.DB_FAIL
                End If
                If drDoors Is Nothing OrElse drDoors.Count <> 1 Then
                    sErr = "No door found with ID: " & activityData.door_id
                    Return ACTIVITY_RESULT.PERMANENT_FAILURE
                End If

                sDoorName = NullToString(drDoors(0)("name"), "")
                ' The door's external_data column becomes the eventaddr field of the body.
                sDeviceID = NullToString(drDoors(0)("external_data"), "")
                ' Find device serial number
                ' If invalid id, use -1
                If String.IsNullOrEmpty(sDeviceID) Then
                    sDeviceID = "-1"
                End If


                ' With Zones
                If NullToInteger(drDoors(0)("zone_2_id"), -1) = activityData.zone_end_id Then
                    'entering the area
                    iBadgeType = EventTypes.Open
                    ' Entering gives inoutstatus 0 and the door's entry reader; exiting gives
                    ' inoutstatus 1 and its exit reader. Both columns hold local reader ids, as
                    ' the joins in sSQLReadersXPE show.
                    sReaderExtId = NullToString(drDoors(0)("external_entry_reader_id"), "")
                Else
                    'exiting the area
                    iBadgeType = 1
                    sReaderExtId = NullToString(drDoors(0)("external_exit_reader_id"), "") ' If exist only
                End If
            ElseIf bIsMuster Then
                ' For muster activities, the reader's external_muster_reader_id is used when
                ' positive and the activity's own reader id otherwise. Other non-badge activities
                ' keep the reader id set at the start.
                Dim iMusterReaderID As Integer = g_dbConn.GetFieldFromDB("readers", "id = " & activityData.reader_id, g_dbConn.ConnectionString(), "external_muster_reader_id", -1, conn, trans)

                If iMusterReaderID > 0 Then
                    sReaderExtId = CStr(iMusterReaderID)
                Else
                    sReaderExtId = CStr(activityData.reader_id)
                End If

            End If

            '------------------------------------------------------------------------------------------------
            ' Event - Set Access Code
            If TypeOf activityData Is BadgeActivityData Then
                ' Only granted or not matters here: granted gives 0 and anything else gives 23,
                ' for badge and other activities alike.
                If activityData.entry_granted Then
                    eventResult = EventTypes.Open 'Open
                Else
                    eventResult = EventTypes.IllegalAccess 'IllegalAccess - Invalid Access Zone
                    'e.g. repeated activity
                    Dim notes As String = NullToString(activityData.notes, "")
                End If
            Else
                If activityData.entry_granted Then
                    eventResult = EventTypes.Open 'Open
                Else
                    eventResult = EventTypes.IllegalAccess 'IllegalAccess - Invalid Access Zone
                End If
            End If

            '------------------------------------------------------------------------------------------------

            ' Get reader external id
            sSQL = "Select * from readers where id = " & sReaderExtId
            ' An empty id means the door has no reader linked in the chosen direction. This is
            ' reported as a permanent failure before the query built above runs.
            If sReaderExtId = "" Then
                sErr = $"No external reader found for XPressEntry door {sDoorName}"
                Return ACTIVITY_RESULT.PERMANENT_FAILURE
            End If

            Dim drReader As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans, sErr)
            If drReader Is Nothing Then
                Return ACTIVITY_RESULT.DB_FAIL
            End If
            If drReader.Count = 0 Then
                sErr = "Failed to find reader with id = " & sReaderExtId
                Return ACTIVITY_RESULT.PERMANENT_FAILURE
            End If
            ' The reader's external id (with the prefix added) and its name are re-read from the
            ' local readers row.
            sReaderExtId = GetExternalIDPrefix() & NullToString(drReader(0)("external_id"), "")
            sReaderName = NullToString(drReader(0)("name"), "")

            ' Get user external id
            If activityData.user_id > 0 Then
                ' The user's employee_no becomes the pin field. Without a user id the pin is empty
                ' and the name comes from the activity.
                sSQL = "Select * from users where id = " & activityData.user_id
                Dim drUser As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans, sErr)
                If drUser Is Nothing Then
                    Return ACTIVITY_RESULT.DB_FAIL
                End If
                If drUser.Count = 0 Then
                    sErr = "Failed to find user with id = " & activityData.user_id
                    Return ACTIVITY_RESULT.PERMANENT_FAILURE
                End If
                sUserExtID = GetExternalIDPrefix() & NullToString(drUser(0)("external_id"), "")
                sUserName = NullToString(drUser(0)("first_name"), "") & " " & NullToString(drUser(0)("last_name"), "")
                sEmployeeNo = NullToString(drUser(0)("employee_no"), "")
            End If

            ' Get badge external id
            If activityData.badge_id > 0 Then
                sSQL = "Select * from badges where id = " & activityData.badge_id
                Dim drBadge As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans, "")
                If drBadge Is Nothing Then
                    Return ACTIVITY_RESULT.DB_FAIL
                End If
                If drBadge.Count = 0 Then
                    sErr = "Failed to find badge with id = " & activityData.badge_id
                    Return ACTIVITY_RESULT.PERMANENT_FAILURE
                End If
                sBadgeExtID = GetExternalIDPrefix() & NullToString(drBadge(0)("external_id"), "")
                iFacilityCode = NullToInteger(drBadge(0)("facility_code"), -1)

                ' The card number is parsed from badge_no. For example, 1234 parses and is sent as
                ' cardno=4D2 with verify type CardOnly, while a non-numeric value leaves 0, which
                ' selects Face for a granted event and keeps Others otherwise. Without a badge id,
                ' the card stays 0 and the verify type stays Others.
                Dim i As Long = iCardNumber
                Long.TryParse(activityData.badge_no, i)
                iCardNumber = i
                If CDec(iCardNumber) < 1 Then
                    If eventResult = 0 Then iVerifyType = VerifyTypes.Face
                Else
                    iVerifyType = VerifyTypes.CardOnly
                End If
            Else
                sBadgeExtID = CStr(0)
            End If
            ' Posted to the push port with the device serial; the body is a single tab-separated
            ' rtlog record.
            Dim sAPIRoute As String = $"/iclock/cdata?SN={m_sDeviceSerialNo}&table=rtlog"

            'time	“2022-12-15 11:01:20. 970”	Currently the maximum fraction accuracy is 9 digits
            Dim timestamp As String = dtAccessTime.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")

            'The token is the MD5 hash of the registry code, device SN and timestamp
            Dim token As (sig As String, time_stamp As String) = (sig:="", time_stamp:="")
            ' Without a registry code, device initialization runs and the token stays empty for
            ' this post. Later calls can sign once the code has been filled.
            If String.IsNullOrEmpty(m_sRegistryCode) Then
                InitializeInformationInteraction(dtAccessTime)
            Else
                token = CalculateToken(m_sRegistryCode, dtAccessTime)
            End If

            ' Fields are tab-separated key=value pairs; the card number is sent in hexadecimal,
            ' and index carries the local activity id.
            Dim sBody As String = "time=" & timestamp &
                         vbTab & "pin=" & sEmployeeNo &
                         vbTab & "cardno=" & Hex(iCardNumber) &
                         vbTab & "eventaddr=" & sDeviceID &
                         vbTab & "event=" & eventResult &
                         vbTab & "inoutstatus=" & iBadgeType &
                         vbTab & "verifytype=" & iVerifyType &
                         vbTab & "index=" & activityData.id

            ' The post's outcome becomes the activity result, SUCCESS only for a successful HTTP
            ' response.
            stRet = PostAPIData(sAPIRoute, sBody, sErr, token.sig, timestamp)

        Catch ex As Sockets.SocketException
            stRet = ACTIVITY_RESULT.COMMS_FAIL
            sErr = GetExceptionText(ex, 25)
        Catch ex As Exception
            stRet = ACTIVITY_RESULT.FAILURE
            sErr = "Send Activity Failed: Reason " & vbCrLf & GetExceptionText(ex, 25)

        End Try

        Return stRet

    End Function

    ''' <summary>
    ''' Maps an access level to a group whose external id is the prefix plus the level id, the key
    ''' MapGroupsUsers and MapGroupsReaders use to look groups up. Returns Nothing only for a null
    ''' input.
    ''' </summary>
    Public Function MapGroupData(ByVal jsonObject As JObject) As GroupData


        Dim groupData As New GroupData
        If jsonObject IsNot Nothing Then
            groupData.external_id = GetExternalIDPrefix() & NullToString(jsonObject("id"), "")
            groupData.name = NullToString(jsonObject("name"), "")
            Return groupData
        End If

        Return Nothing


    End Function

    ''' <summary>
    ''' Maps an acc_door row: the external id is the prefix plus id, dev_id goes to external_data_2
    ''' and door_no goes to external_data.
    ''' </summary>
    Public Function MapDoors(dr As NpgsqlDataReader) As DoorData

        Dim doorsData As New DoorData
        If dr IsNot Nothing Then
            doorsData.external_id = GetExternalIDPrefix() & NullToString(dr("id"), "")
            doorsData.name = NullToString(dr("name"), "")
            doorsData.external_data_2 = NullToString(dr("dev_id"), "")
            doorsData.external_data = NullToString(dr("door_no"), "")
            Return doorsData
        End If

        Return Nothing


    End Function


    ''' <summary>
    ''' external_data_2 holds the prefix plus doorId even when doorId is empty, which leaves just
    ''' the prefix; UpdateReaders and UpdateGroupsReaders match doors and readers on it. door_id
    ''' comes from the door map when doorId is present, and a key absent from the Hashtable gives
    ''' Nothing.
    ''' </summary>
    Public Function MapReaders(jsonObject As JObject, Optional htdoors As Hashtable = Nothing) As ReaderData

        Dim readerData As New ReaderData()
        If jsonObject IsNot Nothing Then
            readerData.external_id = GetExternalIDPrefix() & NullToString(jsonObject("id"), "")
            readerData.name = NullToString(jsonObject("name"), "")
            readerData.external_data = NullToString(jsonObject("readerNo"), "")
            readerData.external_data_2 = GetExternalIDPrefix() & NullToString(jsonObject("doorId"), "")
            If htdoors IsNot Nothing Then
                If Not String.IsNullOrEmpty(NullToString(jsonObject("doorId"), "")) Then
                    readerData.door_id = htdoors(GetExternalIDPrefix() & NullToString(jsonObject("doorId"), ""))
                End If
            End If
            Return readerData
        End If

        Return Nothing


    End Function


    ''' <summary>
    ''' Maps a person to a user: name and lastName become the first and last name, pin becomes the
    ''' employee number, and the external id is the prefix plus the person id, which the photo
    ''' mapping reuses unchanged.
    ''' </summary>
    Private Function MapUser(userJsonObject As JObject) As BaseData

        Dim userdata As New UserData()
        If userJsonObject IsNot Nothing Then
            Dim sUserAreaID As String = NullToString(userJsonObject("authAreaId"), "")
            Dim bAreaRestricted As Boolean = m_bEnableArea

            userdata.first_name = NullToString(userJsonObject("name"), "")
            userdata.last_name = NullToString(userJsonObject("lastName"), "")
            userdata.external_id = GetExternalIDPrefix() & NullToString(userJsonObject("id"), "")
            userdata.email = NullToString(userJsonObject("email"), "")
            userdata.employee_no = NullToString(userJsonObject("pin"), "")

            Return userdata

        End If

        Return Nothing


    End Function


    ''' <summary>
    ''' The badge external id is the prefix, the person id, an underscore and the card number;
    ''' person 15 with card 998 gives prefix15_998, so a changed card number produces a new badge
    ''' id. Access start and end times become activation and expiration dates only when present.
    ''' </summary>
    Private Function MapBadges(badgeJsonObject As JObject) As BaseData

        Dim badgedata As New BadgeData()
        If badgeJsonObject IsNot Nothing Then
            badgedata.external_id = GetExternalIDPrefix() & NullToString(badgeJsonObject("id"), "") & "_" & NullToString(badgeJsonObject("cardNo"), "")
            badgedata.badge_no = NullToString(badgeJsonObject("cardNo"), "")

            If Not String.IsNullOrEmpty(CStr(badgeJsonObject("accStartTime"))) Then
                badgedata.activation_date = NullToDate(badgeJsonObject("accStartTime"))
            End If

            If Not String.IsNullOrEmpty(CStr(badgeJsonObject("accEndTime"))) Then
                badgedata.expiration_date = NullToDate(badgeJsonObject("accEndTime"))
            End If
            Return badgedata
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' Decodes the inline base64 photo; data that cannot be decoded returns Nothing, so no picture
    ''' is raised. The external id equals the owning user's, and photoPath is kept in external_data
    ''' when present.
    ''' </summary>
    Public Function MapPictureData(userImageJsonResponse As JObject) As PictureData
        Dim pictureData As New PictureData()

        pictureData.external_id = GetExternalIDPrefix() & NullToString(userImageJsonResponse("id"), "")
        If userImageJsonResponse.ContainsKey("photoPath") Then
            pictureData.external_data = CStr(userImageJsonResponse("photoPath"))
        End If
        Dim bytes As Byte() = Nothing
        Try
            bytes = Convert.FromBase64String(CStr(userImageJsonResponse("personPhoto")))

        Catch ex As Exception
            bytes = Nothing
        End Try

        If bytes IsNot Nothing Then
            pictureData.picture = bytes
        Else
            pictureData = Nothing
        End If
        Return pictureData
    End Function

    ''' <summary>
    ''' Creates one group link per access level. The external id is the prefix, the level id, an
    ''' underscore and the user's already prefixed external id, so with prefix P, level 3 and user
    ''' P15 it is P3_P15. An unknown level leaves group_id as Nothing, and an empty level string
    ''' returns Nothing.
    ''' </summary>
    Private Function MapGroupsUsers(accessLevel As String, userExternalId As String, htgroups As Hashtable) As BaseData

        ' user can be access multiple groups, for each assigned level there will be a separated groupUser to be created
        Dim groupUserData As New GroupUserData
        If Not String.IsNullOrEmpty(accessLevel) Then

            groupUserData.group_id = htgroups(GetExternalIDPrefix() & accessLevel)
            groupUserData.external_id = GetExternalIDPrefix() & accessLevel & "_" & userExternalId
            Return groupUserData
        End If

        Return Nothing


    End Function

    ''' <summary>
    ''' Links a group to a local reader: the group comes from level_id through the group map, and
    ''' the external id from the acc_level_door row id plus the local reader id.
    ''' </summary>
    Private Function MapGroupsReaders(dr As NpgsqlDataReader, drReader As DataRow, htGroups As Hashtable, htDoors As Hashtable) As BaseData

        Dim groupReaderData As New GroupReaderData
        If dr IsNot Nothing Then
            groupReaderData.group_id = htGroups(GetExternalIDPrefix() & NullToString(dr("level_id"), ""))

            groupReaderData.external_id = GetExternalIDPrefix() & NullToString(dr("id"), "") & "_" & NullToString(drReader("id"), "")
            groupReaderData.reader_id = NullToString(drReader("id"), "")
            Return groupReaderData
        End If

        Return Nothing

    End Function

    Private Function BuildBaseAPIRoute(port As String) As String
        Return IIf(m_bUseHttps, "https://", "http://") & m_hostURL & ":" & port
    End Function

    ''' <summary>
    ''' Returned by the certificate validation callback when ignoring SSL errors is switched on, so
    ''' every certificate is then accepted.
    ''' </summary>
    Public Function IgnoreSSL() As Boolean
        Return m_bIgnoreSSLErrors
    End Function

    ''' <summary>
    ''' Each request gets a new client. A positive timeout is set in milliseconds, so 30 seconds
    ''' becomes 30000; a construction error returns Nothing.
    ''' </summary>
    Private Function BuildRestClient(port As String) As IRestClient
        Try

            Dim client As New RestClient(BuildBaseAPIRoute(port))
            If m_iRESTTimeoutInSeconds > 0 Then
                client.Timeout = m_iRESTTimeoutInSeconds * 1000
            End If
            Return client
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Private Function AcceptAllCertifications(ByVal sender As Object, ByVal certification As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return True
    End Function

    Private Function RejectUnsignedCertifications(ByVal sender As Object, ByVal certification As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Sends a GET to the REST port with basic authentication and the access token added as a
    ''' parameter. The route written to the console or debug log has the token replaced by ***. A
    ''' successful response is parsed as JSON; an HTTP failure, an unparseable body or any other
    ''' exception is logged and returns Nothing, which callers treat as no data.
    ''' </summary>
    Private Function GetAPIDataAsObject(sAPIRoute As String) As JObject
        Try
            Dim sLogRoute As String = sAPIRoute
            If Not String.IsNullOrEmpty(m_accesstoken) Then
                sLogRoute = sAPIRoute.Replace(m_accesstoken, "***")
            End If
            If Environment.UserInteractive Then
                Console.WriteLine("sAPIRoute: " & sLogRoute)
            End If
            If m_bOverlyVerboseAPIData Then
                RaiseLoggedEvent($"API GET Query for {sLogRoute}", LOG_TYPE.DEBUG)
            End If


            Dim timer As New Stopwatch()
            timer.Start()


            Dim client As RestClient = BuildRestClient(m_sAPIPort)


            If m_bIgnoreSSLErrors Then
                client.RemoteCertificateValidationCallback = Function(a, b, c, d) IgnoreSSL()
            End If

            'Build request
            Dim request As New RestRequest(sAPIRoute, Method.Get)
            request.AddParameter("access_token", m_accesstoken)
            request.AddHeader("Accept", "Application/json")

            'Authentication
            Dim authenticator = New HttpBasicAuthenticator(m_username, m_password)
            authenticator.Authenticate(client, request)

            Dim response As RestResponse = client.Execute(request)

            If response.IsSuccessful Then


                If m_bOverlyVerboseAPIData Then
                    RaiseLoggedEvent($"Api Success in ({timer.ElapsedMilliseconds}ms):" & vbCrLf & response.Content, LOG_TYPE.DEBUG)
                End If
                Return JObject.Parse(response.Content)
            Else
                Dim sErr As String = "Error Getting API Data: " & response.StatusDescription & " : " & response.StatusDescription
                If Not String.IsNullOrEmpty(response.ErrorMessage) Then
                    sErr &= vbCrLf & response.ErrorMessage
                End If
                If response.ErrorException IsNot Nothing Then
                    sErr &= vbCrLf & GetExceptionText(response.ErrorException, 25)
                End If
                RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
                Return Nothing

            End If
        Catch ex As Exception
            RaiseLoggedEvent($"Error in GetAPIDataAsObject : {ex.Message}", LOG_TYPE.ERROR)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Posts the rtlog body to the push port with the token and timestamp in a Cookie header, plus
    ''' the session id when one exists. Success returns SUCCESS; an HTTP 500 returns COMMS_FAIL and
    ''' any other failure returns FAILURE, with the status and error text in sErr. The result is
    ''' assigned through the function name.
    ''' </summary>
    Private Function PostAPIData(
        sAPIRoute As String,
        sBody As String,
        ByRef sErr As String,
        token As String,
        timestamp As DateTime
    ) As ACTIVITY_RESULT

        If Environment.UserInteractive Then
            Console.WriteLine("sAPIPostRoute: " & sAPIRoute)
        End If
        Dim timer As New Stopwatch()
        timer.Start()

        Dim client As RestClient = BuildRestClient(m_sPushAPIPort)
        Dim request As New RestRequest(sAPIRoute, Method.Post)

        'Build request
        request.AddHeader("Cookie", "token = " & token & ", timestamp = " & timestamp)
        request.AddHeader("Accept", "Application/push")
        request.AddHeader("User-Agent", "iClock Proxy/1.09")
        request.AddHeader("Connection", "starting")
        request.AddHeader("Accept-Charset", "UTF-8")
        request.AddHeader("Accept-Language", "zh-CN")
        request.AddHeader("Content-Type", "Application/Push")
        request.AddHeader("Content-Language", "zh-CN")
        If Not String.IsNullOrEmpty(m_sessionId) Then
            request.AddHeader("SessionID", m_sessionId)
        End If
        request.AddParameter("application/push", sBody, ParameterType.RequestBody)

        If m_bOverlyVerboseAPIData Then
            RaiseLoggedEvent("API Query for " & sAPIRoute & vbCrLf & "Body:" & vbCrLf & sBody, LOG_TYPE.DEBUG)
        End If

        Dim response As RestResponse = client.Execute(request)

        If response.IsSuccessful Then
            PostAPIData = ACTIVITY_RESULT.SUCCESS
            If m_bOverlyVerboseAPIData Then
                RaiseLoggedEvent($"Api Post Success in ({timer.ElapsedMilliseconds}ms):" & vbCrLf & response.Content, LOG_TYPE.DEBUG)
            End If
        Else
            PostAPIData = ACTIVITY_RESULT.FAILURE
            If response.StatusCode = HttpStatusCode.InternalServerError Then
                PostAPIData = ACTIVITY_RESULT.COMMS_FAIL
            End If

            sErr = "Error Posting API Data: " & CInt(response.StatusCode) & " : " & response.StatusDescription
            If Not String.IsNullOrEmpty(response.ErrorMessage) Then
                sErr &= vbCrLf & response.ErrorMessage
            End If
            If response.ErrorException IsNot Nothing Then
                sErr &= vbCrLf & GetExceptionText(response.ErrorException, 25)
            End If
            Dim sSuccessResponse As String = response.Content

            If m_bOverlyVerboseAPIData Then
                RaiseLoggedEvent(sErr & vbCrLf & response.Content, LOG_TYPE.DEBUG)
            End If
        End If

        timer.Stop()

    End Function

    ''' <summary>
    ''' Finds a key=value line in a newline-separated reply and returns the trimmed text after the
    ''' first equals sign. For example, key SessionID in a reply whose lines are SessionID=abc and
    ''' X=1 gives abc. Trimming also drops a carriage return left by CRLF line ends, and a missing
    ''' key gives an empty string.
    ''' </summary>
    Public Function GetValueFromConfig(config As String, key As String) As String
        Dim lines As String() = config.Trim().Split(New String() {"" & vbLf & ""}, StringSplitOptions.RemoveEmptyEntries)
        For Each line As String In lines
            If line.StartsWith(key & "=") Then
                Return line.Substring(line.IndexOf("="c) + 1).Trim()
            End If
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Lists areas as name/id items for choosing the area filter. Only the first 100 are read, and
    ''' only after GetStatus succeeds; errors are logged and the list is returned as far as it got.
    ''' </summary>
    Public Function GetAllSites() As List(Of ItemWithID)
        Dim sErr As String = ""
        Dim lst As New List(Of ItemWithID)
        Try
            If GetStatus(sErr) Then

                Dim jsonResponse As JObject = GetAPIDataAsObject($"api/PersArea/area/list?access_token={m_accesstoken}&pageNo=1&pageSize=100")
                Dim records As JArray = CType(jsonResponse("data"), JArray)
                If jsonResponse IsNot Nothing AndAlso jsonResponse.Count > 0 Then
                    For Each site As JObject In records
                        If site.ContainsKey("id") Then
                            lst.Add(New ItemWithID(NullToString(site("name"), ""), NullToString(site("id"), "")))
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Error in fetching areas : " + ex.Message, LOG_TYPE.ERROR)
        End Try
        Return lst
    End Function

    ''' <summary>
    ''' Posts the registry request. A reply containing Result=true is split on equals signs and the
    ''' second piece is kept as the registry code, so A=B=C gives B. The code is raised as a state
    ''' change keyed by the device serial, the key SetSettings reads it from; any other reply clears
    ''' the code and returns False.
    ''' </summary>
    Private Function RegisterDevice() As Boolean
        Dim bRet As Boolean = True
        Dim sResult As String = ""
        Try
            sResult = PushAPIDataAsObject($"/iclock/registry?SN={m_sDeviceSerialNo}&options=all HTTP/1.1", Method.Post, False, "")
            If sResult.Contains("Result=true") Then
                m_sRegistryCode = sResult.Split("="c)(1)
                RaiseTableStateChangedFromDataManager(m_sDeviceSerialNo, m_sRegistryCode)
            Else
                RaiseLoggedEvent($"Error in register device with SN {m_sDeviceSerialNo}: " & sResult, LOG_TYPE.ERROR)
                m_sRegistryCode = ""
            End If

            If String.IsNullOrEmpty(m_sRegistryCode) Then
                bRet = False
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Exception in Device Registration - " + ex.Message, LOG_TYPE.ERROR)
        End Try
        Return bRet
    End Function
    ''' <summary>
    ''' Sends a ping signed with the registry code and the current UTC time, initializing the device
    ''' first when no code is known. An empty ping reply or an exception returns False.
    ''' </summary>
    Public Function GetHeartBeat() As Boolean
        Dim bRet As Boolean = True

        Try
            If String.IsNullOrEmpty(m_sRegistryCode) Then
                SyncLock m_lock
                    InitializeInformationInteraction(DateTime.Now)
                End SyncLock
            End If
            Dim token As (sig As String, time_stamp As String) = CalculateToken(m_sRegistryCode, DateTime.UtcNow)
            SyncLock m_lock
                Dim pingResponse As String = GetSDKAPIDataAsObject($"/iclock/ping?SN={m_sDeviceSerialNo} HTTP/1.1", False, token.sig)
                If String.IsNullOrEmpty(pingResponse) Then
                    bRet = False
                End If
            End SyncLock
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Exception in HeartBeat - " + ex.Message, LOG_TYPE.ERROR)
        End Try

        Return bRet
    End Function
    ''' <summary>
    ''' Posts the push configuration request under m_syncLock with the token in a cookie, and keeps
    ''' the SessionID value from the reply; an empty reply returns False.
    ''' </summary>
    Private Function ConfigureDevice(token As String) As Boolean
        Dim bRet As Boolean = True
        Dim sResult As String = ""
        Try

            SyncLock m_syncLock
                sResult = PushAPIDataAsObject($"iclock/push?SN={m_sDeviceSerialNo}&options=all HTTP/1.1", Method.Post, True, token)
            End SyncLock
            If Not String.IsNullOrEmpty(sResult) Then
                m_sessionId = GetValueFromConfig(sResult, "SessionID")
            End If
            If String.IsNullOrEmpty(sResult) Then
                bRet = False
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Exception in Device Registration - " + ex.Message, LOG_TYPE.ERROR)
        End Try

        Return bRet
    End Function
    ''' <summary>
    ''' Computes the push-request signature: the UTF-8 bytes of the registry code, the device serial
    ''' and the time to the second are concatenated and hashed with MD5. It returns 32 lowercase hex
    ''' characters together with the formatted time. The same inputs always give the same signature,
    ''' so the time passed in must match the one the request carries.
    ''' </summary>
    Public Function CalculateToken(ByVal registry_code As String, ByVal time_stamp As DateTime) As (sig As String, time_stamp As String)
        Dim timestamp As String = time_stamp.ToString("yyyy-MM-dd HH:mm:ss")

        Dim registryCodeBytes As Byte() = Encoding.UTF8.GetBytes(registry_code)
        Dim deviceNumberBytes As Byte() = Encoding.UTF8.GetBytes(m_sDeviceSerialNo)
        Dim timestampBytes As Byte() = Encoding.UTF8.GetBytes(timestamp)

        Dim combinedBytes As Byte() = New Byte(registryCodeBytes.Length + deviceNumberBytes.Length + timestampBytes.Length - 1) {}
        Buffer.BlockCopy(registryCodeBytes, 0, combinedBytes, 0, registryCodeBytes.Length)
        Buffer.BlockCopy(deviceNumberBytes, 0, combinedBytes, registryCodeBytes.Length, deviceNumberBytes.Length)
        Buffer.BlockCopy(timestampBytes, 0, combinedBytes, registryCodeBytes.Length + deviceNumberBytes.Length, timestampBytes.Length)

        Using md5 As MD5 = MD5.Create()
            Dim mdBytes As Byte() = md5.ComputeHash(combinedBytes)

            Dim sigStr As String = BitConverter.ToString(mdBytes).Replace("-", "").ToLower

            Return (sigStr, timestamp)
        End Using
    End Function

    ''' <summary>
    ''' Formats bytes as \xNN pairs and logs the result; for example, 10 and 255 give \x0A\xFF.
    ''' </summary>
    Public Function PrintByteValues(bytes As Byte()) As String
        Dim strValue = ""
        For Each val As Byte In bytes
            strValue = strValue & "\x" & val.ToString("X2")
        Next
        RaiseLoggedEvent(strValue, LOG_TYPE.ACTIONS)
        Return strValue
    End Function

    ''' <summary>
    ''' Prepares the device when no registry code is known. A missing serial stops early, and a
    ''' cdata reply of OK or registry=ok means the device is ready. A reply of exactly 406 triggers
    ''' registration followed by ConfigureDevice with a token computed from the given time. The
    ''' returned signature is empty unless that registration path ran.
    ''' </summary>
    Private Function InitializeInformationInteraction(timestamp As DateTime) As String
        Dim token As (sig As String, time_stamp As String) = (sig:="", time_stamp:="")
        Try
            'Check if we have a valid registry code for this device
            If String.IsNullOrEmpty(m_sDeviceSerialNo) Then
                RaiseLoggedEvent("Device Serial Number is not set. Please check setup data manager form.", LOG_TYPE.ERROR)

                Return False
            End If
            'If device SN is already registered we must use that sn instead of the created one
            If String.IsNullOrEmpty(m_sRegistryCode) Then
                Dim heartbeatResult As String = GetSDKAPIDataAsObject($"/iclock/cdata?SN={m_sDeviceSerialNo}&options=all HTTP/1.1", False, "")
                If heartbeatResult = "OK" OrElse heartbeatResult = "registry=ok" Then 'heart beat successful
                    Return True
                ElseIf heartbeatResult = "406" Then
                    If String.IsNullOrEmpty(m_sRegistryCode) Then
                        If RegisterDevice() Then
                            token = CalculateToken(m_sRegistryCode, timestamp)
                            ConfigureDevice(token.sig)

                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Exception in Device Registration - " + ex.Message, LOG_TYPE.ERROR)

        End Try
        Return token.sig
    End Function

    ''' <summary>
    ''' Sends a GET to the push port and returns the body on success. Ping requests get Host,
    ''' keep-alive and Accept headers; other routes get the charset and language headers plus
    ''' SessionID once known. A token cookie is added only when bUseToken is set, and failures are
    ''' logged.
    ''' </summary>
    Private Function GetSDKAPIDataAsObject(sAPIRoute As String, Optional bUseToken As Boolean = False, Optional token As String = "") As String
        Try
            If m_bOverlyVerboseAPIData Then
                RaiseLoggedEvent("API SDK Data Route : " & sAPIRoute, LOG_TYPE.DEBUG)
                If Environment.UserInteractive Then
                    Console.WriteLine("API SDK Data Route : " & sAPIRoute)
                End If
            End If

            Dim client As RestClient = BuildRestClient(m_sPushAPIPort)

            If m_bIgnoreSSLErrors Then
                client.RemoteCertificateValidationCallback = Function(a, b, c, d) IgnoreSSL()
            End If

            'Build request
            Dim request As New RestRequest(sAPIRoute, Method.Get)
            request.AddHeader("User-Agent", "iClock Proxy/1.09")
            If sAPIRoute.Contains("ping") Then
                request.AddHeader("Host", m_hostURL & ":" & m_sPushAPIPort)
                request.AddHeader("Connection", "keep-alive")
                request.AddHeader("Accept", "*/*")
            Else
                request.AddHeader("Connection", "starting")
                request.AddHeader("Accept-Charset", "UTF-8")
                request.AddHeader("Accept-Language", "zh-CN")
                If Not String.IsNullOrEmpty(m_sessionId) Then
                    request.AddHeader("SessionID", m_sessionId)
                End If
            End If
            If bUseToken Then
                request.AddHeader("Cookie", "token = " & token)
            End If
            Dim response As RestResponse = client.Execute(request)

            If response.IsSuccessful Then
                If m_bOverlyVerboseAPIData Then
                    RaiseLoggedEvent("Api Success : " & vbCrLf & response.Content, LOG_TYPE.DEBUG)
                End If
                Return response.Content
            Else
                Dim sErr As String = "Error Getting API Data: " & response.StatusDescription & " : " & response.StatusDescription
                If Not String.IsNullOrEmpty(response.ErrorMessage) Then
                    sErr &= vbCrLf & response.ErrorMessage
                End If
                If response.ErrorException IsNot Nothing Then
                    sErr &= vbCrLf & GetExceptionText(response.ErrorException, 25)
                End If
                RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
                Return False
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Error in GetAPIDataAsObject : " & ex.Message, LOG_TYPE.ERROR)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Sends a push-protocol request with the given method and returns the body on success, or
    ''' Nothing after logging an HTTP failure. Exceptions are not caught here, so RegisterDevice and
    ''' ConfigureDevice catch them.
    ''' </summary>
    Private Function PushAPIDataAsObject(sAPIRoute As String, sAPIMethod As Method, Optional bUseToken As Boolean = False, Optional token As String = "") As String
        RaiseLoggedEvent("sAPIRoute: " & sAPIRoute, LOG_TYPE.DEBUG)
        Dim timer As New Stopwatch()
        timer.Start()

        Dim client As RestClient = BuildRestClient(m_sPushAPIPort)

        If m_bIgnoreSSLErrors Then
            client.RemoteCertificateValidationCallback = Function(a, b, c, d) IgnoreSSL()
        End If

        Dim request As New RestRequest(sAPIRoute, sAPIMethod)

        'Build request
        request.AddHeader("Accept", "Application/push")
        request.AddHeader("User-Agent", "iClock Proxy/1.09")
        request.AddHeader("Connection", "starting")
        request.AddHeader("Accept-Charset", "UTF-8")
        request.AddHeader("Accept-Language", "zh-CN")
        request.AddHeader("Content-Type", "Application/Push")
        request.AddHeader("Content-Language", "zh-CN")
        If bUseToken Then
            request.AddHeader("Cookie", "token = " & token)
        End If

        Dim response As RestResponse = client.Execute(request)

        If response.IsSuccessful Then
            If m_bOverlyVerboseAPIData Then
                RaiseLoggedEvent($"Api Success in ({timer.ElapsedMilliseconds}ms):" & vbCrLf & response.Content, LOG_TYPE.DEBUG)
            End If
            Return response.Content
        Else
            Dim sErr As String = "Error Getting API Data: " & response.StatusDescription & " : " & response.StatusDescription
            If Not String.IsNullOrEmpty(response.ErrorMessage) Then
                sErr &= vbCrLf & response.ErrorMessage
            End If
            If response.ErrorException IsNot Nothing Then
                sErr &= vbCrLf & GetExceptionText(response.ErrorException, 25)
            End If
            RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
            Return Nothing

        End If
    End Function
End Class
