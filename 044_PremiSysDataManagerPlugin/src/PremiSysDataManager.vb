' Synchronizes an access-control server with the local database and sends local badge activities
' back to it. GetStatus must run first. It builds the query, data and transaction service clients
' from the configured host and ports and validates the credentials, and the update methods all use
' those clients. Full and partial updates pull groups, zones, readers, doors, access rules,
' timezones, users, badges, pictures and group memberships, map each record to a BaseData subtype
' and pass the lists to the base class through Raise…Updated and Raise…Removed calls. Partial runs
' read journal tables on the server's SQL database starting from UTC watermarks kept in
' m_htSettings. Live transactions arrive through the transaction subscription, are optionally
' parked in the message queue, and become badge activities after a duplicate check, while local
' activities go out in batches through AddActivity over a separate net.tcp client.
Imports System.Data.Common
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports System.Runtime.Serialization
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports DataManagerBase
Imports DataManagerBase.cBaseDataManager
Imports IDenticard.APIClient
Imports IDenticard.APIClient.TransactionAPI
Imports IDenticard.API.Enums
Imports IDenticard.Common.DataContracts
Imports Ralvaria.Models
Imports Ralvaria.Models.HeartbeatData
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.modGeneral
Imports System.Net.Security
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Security
Imports IDenticard.API.Objects
Imports System.Security.Cryptography.X509Certificates.X509Certificate
Imports System.Threading.Thread
Imports IDenticard.API
Imports IDenticard.APIClient.DataService
Imports IDenticard.APIClient.QueryService
Imports IDenticard.APIClient.TransactionService
Imports IDenticard.APIClient.TransactionAPI.TransactionDetails
Imports System.Runtime.Serialization.DataContractSerializer
Imports System.Text
Imports Ralvaria.Utilities.Logging
Imports System.TimeZoneInfo

''' <summary>
''' Holds connection settings, sync watermarks and service clients as instance state. SetSettings
''' must run before GetStatus, because the host, ports and credentials it stores are what GetStatus
''' uses to build the clients.
''' </summary>
Public Class PremiSysDataManager
    Inherits cBaseDataManager

    Private m_sFullImportName As String = "DEFAULT"
    Private m_sPartialImportName As String = ""
    Private m_sActivityImportName As String = ""
    Private m_sServerIP As String = ""
    ''' <summary>
    ''' Ports are kept as strings. GetStatus parses the query port with Integer.Parse, so a
    ''' non-numeric value throws there. The query and transaction services share the same default.
    ''' </summary>
    Private m_sQueryPort As String = "9002"
    Private m_sDataPort As String = "9003"
    Private m_sTransactionPort As String = "9002"
    Private m_sUserName As String = ""
    Private m_sPassword As String = ""
    ''' <summary>
    ''' Set to True in StartWatchingTables only after the status check passes, and reset to False in
    ''' StopWatchingTables.
    ''' </summary>
    Private m_bSoftwareEventsEnabled As Boolean = False
    ''' <summary>
    ''' When True, StartEventSubscription and StopEventSubscription install AcceptAllCertifications
    ''' as the process-wide ServicePointManager validation callback.
    ''' </summary>
    Private m_bIgnoreSSLErrors As Boolean = False
    Private m_sDbserver As String = ""
    Private m_sDbport As String = ""
    Private m_sDbuser As String = ""
    Private m_sDbpassword As String = ""
    Private m_sDbName As String = ""
    ''' <summary>
    ''' Gates two things: building m_sPremiSysConnectionString, and the partial update steps that
    ''' query the server's SQL database directly.
    ''' </summary>
    Private m_bEnableDbConnection As Boolean = False
    ''' <summary>
    ''' Stays empty unless enabledbconnection is true. UpdateGroupsReaders, the card journal query,
    ''' occupancy and GetDBConnection all open SqlConnections with it.
    ''' </summary>
    Private m_sPremiSysConnectionString As String = ""
    Private m_iLastActivityID As Integer = 0
    ''' <summary>
    ''' UTC watermarks for the cardholder and card journals. SetSettings loads them from
    ''' m_htSettings or sets a fixed early date when they are absent. The update methods only ever
    ''' move them forward and write them back to m_htSettings.
    ''' </summary>
    Private m_dtLastUserUpdatedTime As Date = Date.MinValue
    Private m_dtLastBadgeUpdatedTime As Date = Date.MinValue
    ''' <summary>
    ''' Windows time-zone id of the server's local clock. tz is resolved from it in SetSettings. It
    ''' is used to turn UTC watermarks into server-local journal times, and server-local transaction
    ''' times into UTC.
    ''' </summary>
    Private m_timezoneinfo As String = "Pacific Standard Time"
    Dim tz As TimeZoneInfo
    ''' <summary>
    ''' Folder prefixed to the PhotoShare column when a cardholder row has no embedded photo.
    ''' MapPictureData trims trailing separators from it in place.
    ''' </summary>
    Private m_photolocation As String = ""
    ''' <summary>
    ''' When True, UpdateBadgesPicturesAndUserGroups logs every column of every cardholder row at
    ''' debug level.
    ''' </summary>
    Private m_bEnableDebugLogging As Boolean = False

    'clients for premisys communication
    Private _queryApi As QueryService
    ''' <summary>
    ''' Singletons fetched and initialised in GetStatus. They stay Nothing until it runs.
    ''' UpdateGroups and UpdateUsers call _dataAPI without a Nothing check.
    ''' </summary>
    Private _dataAPI As DataService
    Private _transactionApi As TransactionService

    ''' <summary>
    ''' Local database query that lists each undeleted door with its entry and exit reader (external
    ''' id, local id, name) and both zone ids and names. A reader only counts when it has an
    ''' external id and is not deleted; the left joins keep doors that lack one.
    ''' UpdateUsersOccupancy filters the result by entryReaderId.
    ''' </summary>
    Private Const sSQLReadersXPE As String = "select r_exit.external_id as exitReader, r_exit.id as exitReaderId,r_exit.name as exitReaderName,
      r_entry.external_id as entryReader,r_entry.id as entryReaderId,r_entry.name as entryReaderName,
      d.id as doorId,d.zone_1_id,d.zone_2_id,(select name from zones where id = d.zone_1_id) as zone_1_name,
     (select name from zones where id = d.zone_2_id) as zone_2_name from doors d
     left join readers r_entry on r_entry.id= d.external_entry_reader_id and r_entry.external_id is not null and r_entry.deleted_at is null
     left join readers r_exit on d.external_exit_reader_id = r_exit.id and r_exit.external_id is not null and r_exit.deleted_at is null where d.deleted_at is null"

    ''' <summary>
    ''' Transaction type sent with every outgoing activity. AddActivity uses AccessDenied for users
    ''' unknown to the server, BuildPremisysTransaction switches to it for an invalid facility code,
    ''' and EntryExit covers the remaining door events.
    ''' </summary>
    Private Enum PremisysTransactionTypes
        AccessDenied = 5
        EntryExit = 6
        Mustering = 192
    End Enum

    ' Access Denied Codes:
    ' 3 - Access Denied - Invalid Facility Code.
    ' 5 - Access Denied - Card not in controller database.
    Private Enum PremisysAccessDeniedTransactionCodes
        Access_Denied_Invalid_Facility_Code = 3
        Access_Denied_Card_Not_In_Controller_Database = 5
    End Enum

    ''' <summary>
    ''' Codes paired with the Mustering type. An activity whose user_id is -1 gets the
    ''' not-in-database code; every other user gets success.
    ''' </summary>
    Private Enum PremisysMusterTransactionCodes
        Mustering_Successful = 1
        Mustering_Card_Not_in_Controller_Database = 2
    End Enum

    ' Entry / Exit Denied Codes:
    ' 1 - Access Denied - Card inactive.
    ' 2 - Access Denied - Card activation date not reached.
    ' 3 - Access Denied - Card expired.
    ' 4 - Access Denied - Invalid time.
    ' 6 - Access Denied - Antipassback violation.
    ' 14 - Access Denied - Access never allowed at this reader.
    ' Entry / Exit Granted Code:
    ' 13 - Access Granted - Door used.
    Private Enum PremisysEntryTransactionCodes
        Access_Denied_Card_Inactive = 1
        Access_Denied_Card_Activation_Date_Not_Reached = 2
        Access_Denied_Card_Expired = 3
        Access_Denied_Invalid_Time = 4
        Access_Denied_Antipassback_Violation = 6
        Access_Granted_Door_Used = 13
        Access_Denied_Access_Never_Allowed_at_this_Reader = 14
    End Enum

    Public Sub New()
        MyBase.New()

    End Sub

    Public Overrides Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE
        Return modDataManagerEnums.DATAMANAGER_TYPE.PREMISYS
    End Function

    ''' <summary>
    ''' Each recognised key is copied from ht only when present, so a missing key leaves the field
    ''' at its default or its value from an earlier call. Values are assigned with implicit
    ''' conversion.
    ''' </summary>
    Public Overrides Sub SetSettings(ByVal ht As Hashtable, ByVal dbConn As cDb)
        MyBase.SetSettings(ht, dbConn)
        If ht.Contains("full_import") Then
            m_sFullImportName = ht("full_import")
        End If
        If ht.Contains("server_ip") Then
            m_sServerIP = ht("server_ip")
        End If
        If ht.Contains("query_port") Then
            m_sQueryPort = ht("query_port")
        End If
        If ht.Contains("data_port") Then
            m_sDataPort = ht("data_port")
        End If
        If ht.Contains("transaction_port") Then
            m_sTransactionPort = ht("transaction_port")
        End If
        If ht.Contains("username") Then
            m_sUserName = ht("username")
        End If
        If ht.Contains("password") Then
            m_sPassword = ht("password")
        End If
        If ht.Contains("dbserver") Then
            m_sDbserver = ht("dbserver")
        End If
        If ht.Contains("dbport") Then
            m_sDbport = ht("dbport")
        End If
        If ht.Contains("dbuser") Then
            m_sDbuser = ht("dbuser")
        End If
        If ht.Contains("dbpassword") Then
            m_sDbpassword = ht("dbpassword")
        End If
        If ht.Contains("dbname") Then
            m_sDbName = ht("dbname")
        End If
        If ht.Contains("enabledbconnection") Then
            m_bEnableDbConnection = ht("enabledbconnection")
        End If
        ' With the flag false the string stays empty. The update methods that check
        ' m_bEnableDbConnection then skip their direct SQL steps.
        If m_bEnableDbConnection Then
            m_sPremiSysConnectionString = "Data Source=" + m_sDbserver + ";Initial Catalog=" + m_sDbName + ";User ID=" + m_sDbuser + ";Password=" + m_sDbpassword
        End If
        ' The watermarks and last activity id are read from m_htSettings rather than ht, because
        ' UpdateUsers and UpdateBadgesPicturesAndUserGroups write their advanced values back
        ' there.
        If m_htSettings.ContainsKey("last_user_updated") Then
            m_dtLastUserUpdatedTime = m_htSettings("last_user_updated")
        Else
            m_dtLastUserUpdatedTime = NullToDate("1/1/1900")
        End If
        If m_htSettings.ContainsKey("last_badge_updated") Then
            m_dtLastBadgeUpdatedTime = m_htSettings("last_badge_updated")
        Else
            m_dtLastBadgeUpdatedTime = NullToDate("1/1/1900")
        End If
        If m_htSettings.ContainsKey("last_activity") Then
            m_iLastActivityID = m_htSettings("last_activity")
        End If
        If ht.Contains("timezoneinfo") Then
            m_timezoneinfo = modGeneral.NullToString(ht("timezoneinfo"), "")
        End If
        ' Resolved on every call. An id unknown to the machine makes FindSystemTimeZoneById throw
        ' and ends SetSettings here, before the photo and debug settings below are read.
        tz = FindSystemTimeZoneById(m_timezoneinfo)
        If ht.Contains("photolocation") Then
            m_photolocation = modGeneral.NullToString(ht("photolocation"), "")
        End If
        If ht.Contains("enable_debug_log") Then
            m_bEnableDebugLogging = ht("enable_debug_log")
        End If
    End Sub

    ''' <summary>
    ''' Opens the settings dialog on the current settings table and returns the dialog result.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As DialogResult
        Dim f As New frmPremiSysDataManager
        Return f.ShowDataSetup(m_htSettings, g_dbConn)
    End Function

    ''' <summary>
    ''' Only pushes local activities out to the server. Incoming activities arrive through the
    ''' transaction subscription instead.
    ''' </summary>
    Public Overrides Function UpdateActivities(sender As Object) As Boolean
        RaiseLoggedEvent("Activity Update Begin:  " & Now.ToLongTimeString, Logging.LOG_TYPE.INFORMATION)
        'send any neccessary activities from xpress entry back to controller
        If m_bActivitiesToDM Then
            SendXPressEntryActivitiesToDM(sender)
        End If

        RaiseLoggedEvent("Activity Update Finish:  " & Now.ToLongTimeString, Logging.LOG_TYPE.INFORMATION)
        Return True
    End Function

    ''' <summary>
    ''' Runs the structural steps of a full update, each one only if every earlier step returned
    ''' True. When direct database access is enabled it then reads the cardholder journal and hands
    ''' the changed cardholders to the badge step, so both steps share one fetch. Timezones and
    ''' intervals are not refreshed here.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
        RaiseLoggedEvent("Partial Table Update Begin:  " & Now.ToLongTimeString, Logging.LOG_TYPE.INFORMATION)
        Dim bRet As Boolean = True
        Dim lstUsers As New List(Of BaseData)
        Dim lstGroupsUsers As New List(Of BaseData)
        Dim lstBadges As New List(Of BaseData)
        Dim lstGroups As New List(Of BaseData)
        Dim lstReaders As New List(Of BaseData)
        Dim lstPictures As New List(Of BaseData)
        Dim lstGroupsReaders As New List(Of BaseData)
        Dim lstActivities As New List(Of BaseData)
        Dim lstCardHolders As New List(Of IDCardHolder)
        Dim lstDoors As New List(Of Door)


        ' Groups, zones and readers are raised before doors because MapDoorData resolves local
        ' zone and reader ids. UpdateReaders also fills lstDoors with the door objects that
        ' UpdateDoors then maps without reading them again.
        If bRet Then
            bRet = UpdateGroups(lstGroups)
        End If

        If bRet Then
            bRet = UpdateZones(lstReaders)
        End If

        If bRet Then
            bRet = UpdateReaders(lstDoors)
        End If

        If bRet Then
            bRet = UpdateDoors(lstDoors)
        End If

        If bRet And m_bEnableDbConnection Then
            bRet = UpdateGroupsReaders(lstGroupsReaders, lstGroups)
        End If

        ' UpdateUsers fills lstCardHolders with the cardholders changed since the user watermark,
        ' and the badge step reads that list next.
        If bRet AndAlso m_bEnableDbConnection Then
            bRet = UpdateUsers(lstActivities, lstCardHolders, True)
        End If

        If bRet AndAlso m_bEnableDbConnection Then
            bRet = UpdateBadgesPicturesAndUserGroups(lstCardHolders, True)
        End If

        RaiseLoggedEvent("Partial Table Update Finish:  " & Now.ToLongTimeString, Logging.LOG_TYPE.INFORMATION)
        Return bRet
    End Function

    ''' <summary>
    ''' Full pull of every list in dependency order, stopping at the first step that returns False.
    ''' Users are enumerated in full, and the badge step enumerates cardholders again itself, so
    ''' lstCardHolders is not passed on.
    ''' </summary>
    Public Overrides Function UpdateTables(sender As Object) As Boolean
        Dim bRet As Boolean = True
        Dim lstUsers As New List(Of BaseData)
        Dim lstGroupsUsers As New List(Of BaseData)
        Dim lstBadges As New List(Of BaseData)
        Dim lstGroups As New List(Of BaseData)
        Dim lstReaders As New List(Of BaseData)
        Dim lstPictures As New List(Of BaseData)
        Dim lstGroupsReaders As New List(Of BaseData)
        Dim lstActivities As New List(Of BaseData)
        Dim lstCardHolders As New List(Of IDCardHolder)
        Dim lstDoors As New List(Of Door)

        RaiseLoggedEvent("Full Table Update Begin:  " & Now.ToLongTimeString, Logging.LOG_TYPE.INFORMATION)

        If bRet Then
            bRet = UpdateGroups(lstGroups)
        End If

        If bRet Then
            bRet = UpdateZones(lstReaders)
        End If

        If bRet Then
            bRet = UpdateReaders(lstDoors)
        End If

        If bRet Then
            bRet = UpdateDoors(lstDoors)
        End If

        If bRet AndAlso m_bEnableDbConnection Then
            bRet = UpdateGroupsReaders(lstGroupsReaders, lstGroups)
        End If


        ' Timezones are raised before their intervals because UpdateTimezoneIntervals iterates the
        ' local timezones table to decide which intervals to read.
        If bRet Then
            bRet = UpdateTimezones()
        End If

        If bRet Then
            bRet = UpdateTimezoneIntervals()
        End If

        If bRet Then
            bRet = UpdateUsers(lstUsers, lstCardHolders, False)
        End If

        If bRet Then
            bRet = UpdateBadgesPicturesAndUserGroups(Nothing, False)
        End If

        RaiseLoggedEvent("Full Table Update Finish:  " & Now.ToLongTimeString, Logging.LOG_TYPE.INFORMATION)
        Return True
    End Function

    ''' <summary>
    ''' Calls GetStatus first, which also (re)initialises the service clients the chosen step needs.
    ''' Users and badges are called without the partial flag, so they always run a full enumeration
    ''' whatever bPartial says. Unsupported lists return False with a message in sErr.
    ''' </summary>
    Public Overrides Function UpdateSingleTable(sender As Object, listName As modDataManagerEnums.LISTS, bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousDataSync As Object = Nothing) As Boolean
        Dim bRet As Boolean = False

        bRet = GetStatus(sErr)

        If bRet Then
            Select Case listName
                Case modDataManagerEnums.LISTS.zones
                    bRet = UpdateZones(New List(Of BaseData))
                Case modDataManagerEnums.LISTS.groups
                    bRet = UpdateGroups(New List(Of BaseData))
                Case modDataManagerEnums.LISTS.doors
                    bRet = UpdateDoors(New List(Of Door))
                Case modDataManagerEnums.LISTS.readers
                    Dim lstReaders As New List(Of Door)
                    bRet = UpdateReaders(lstReaders)
                Case modDataManagerEnums.LISTS.users
                    bRet = UpdateUsers(New List(Of BaseData), Nothing)
                Case modDataManagerEnums.LISTS.badges
                    bRet = UpdateBadgesPicturesAndUserGroups(Nothing)
                Case modDataManagerEnums.LISTS.groups_readers
                    bRet = UpdateGroupsReaders(New List(Of BaseData), New List(Of BaseData))
                Case modDataManagerEnums.LISTS.timezones
                    bRet = UpdateTimezones()
                Case modDataManagerEnums.LISTS.timezone_intervals
                    bRet = UpdateTimezoneIntervals()
                Case Else
                    bRet = False
                    sErr = "Single Table Update not supported for " & listName.ToString
            End Select
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Entry point for transactions that Callback_TransactionEvent parked in the message queue. obj
    ''' must be the base64 text made by SerializeSoftwareEventObject. The mapped activity is
    ''' appended to lstOut by ProcessMessage; conn and trans are not used here.
    ''' </summary>
    Public Overrides Function ProcessMessageQueueSoftwareEventList(obj As Object, ByRef lstOut As List(Of BaseData), conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        RaiseLoggedEvent("ProcessMessageQueueSoftwareEventList", Logging.LOG_TYPE.INFORMATION)
        Dim bRet As Boolean = True

        Dim tran As TransactionDetails = DeserializeSoftwareEventObject(obj)

        If tran Is Nothing Then
            sErr = "Error in Deserialization"
            bRet = False
        Else
            ProcessMessage(lstOut, tran)
            bRet = True
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Serializes a TransactionDetails to DataContract XML, reads the stream back as text and
    ''' base64-encodes it with the shared helper. An obj of any other type makes the CType throw.
    ''' </summary>
    Public Overrides Function SerializeSoftwareEventObject(obj As Object) As String
        Dim result As String = ""
        Dim dataContractSerializer As New DataContractSerializer(GetType(TransactionDetails))

        Using memoryStream As New MemoryStream()
            ' Cast obj to TransactionDetails type before serializing
            Dim transactionDetails As TransactionDetails = CType(obj, TransactionDetails)

            ' Serialize the TransactionDetails object to XML
            dataContractSerializer.WriteObject(memoryStream, transactionDetails)

            ' Convert the serialized data to a string
            memoryStream.Position = 0
            ' The stream was rewound just above, so the reader sees the whole XML. StreamReader
            ' decodes it as UTF-8, the encoding DataContractSerializer writes and
            ' DeserializeSoftwareEventObject reads back.
            Using reader As New StreamReader(memoryStream)
                result = reader.ReadToEnd()
            End Using
        End Using

        Return modGeneral.SerializeDatatoB64(result)
    End Function

    ''' <summary>
    ''' Reverses SerializeSoftwareEventObject: base64 back to the XML text, the text to UTF-8 bytes,
    ''' then ReadObject into a TransactionDetails. Malformed XML makes ReadObject throw rather than
    ''' return Nothing.
    ''' </summary>
    Protected Overrides Function DeserializeSoftwareEventObject(obj As String) As Object
        Dim result As TransactionDetails
        Dim serializedA As String = CType(DeSerializeDataFromB64(obj), String)
        Dim dataContractDeserializer As New DataContractSerializer(GetType(TransactionDetails))

        Using memoryStream As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(serializedA))
            ' Deserialize the data from XML into a TransactionDetails object
            result = CType(dataContractDeserializer.ReadObject(memoryStream), TransactionDetails)
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Returns True in every case. The outcome of UpdateUsersOccupancy is only logged as success or
    ''' failure.
    ''' </summary>
    Public Overrides Function UpdateOccupancy(sender As Object) As Boolean
        RaiseLoggedEvent("Occupancy Update Begin:  " & Now.ToLongTimeString, Logging.LOG_TYPE.INFORMATION)
        If m_bPullOccupancy Then
            If UpdateUsersOccupancy() Then
                RaiseLoggedEvent("Successfully Updated XPE Occupancy: " & Now.ToLongTimeString, Logging.LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent("Failed to Update XPE Occupancy: " & Now.ToLongTimeString, Logging.LOG_TYPE.ERROR)
            End If
        End If
        RaiseLoggedEvent("Occupancy Update Finish:  " & Now.ToLongTimeString, Logging.LOG_TYPE.INFORMATION)
        Return True

    End Function

    ''' <summary>
    ''' Zones arrive from the query service as id-to-name pairs of access_zone objects, and
    ''' MapZoneData drops ids of 0 or below. If the client is Nothing the list stays empty and
    ''' GetDeletedRecords still runs on it.
    ''' </summary>
    Private Function UpdateZones(lstZones As List(Of BaseData)) As Boolean
        Dim bRet As Boolean = True

        Dim dictPremiSysData As New Dictionary(Of Short, String)
        Dim zoneTypeEnum As AccessObjectType = AccessObjectType.none
        'get the zones from PremiSys
        If Not _queryApi Is Nothing Then
            zoneTypeEnum = AccessObjectType.access_zone
            dictPremiSysData = _queryApi.EnumerateTypeObjects(m_sUserName, m_sPassword, zoneTypeEnum)
            For Each record As KeyValuePair(Of Short, String) In dictPremiSysData
                Dim zd As ZoneData = MapZoneData(record)
                If Not zd Is Nothing Then
                    lstZones.Add(zd)
                End If
            Next
        End If

        If bRet Then
            Dim lstDeleted As List(Of BaseData) = GetDeletedRecords("zones", lstZones, True)
            If lstDeleted.Count > 0 Then
                RaiseZonesRemoved(lstDeleted)
            End If
        End If

        'fire the zones event
        If lstZones.Count > 0 Then
            RaiseZonesUpdated(lstZones)
            ' Cleared after raising, so the list the caller passed in comes back empty.
            lstZones.Clear()
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Derives each local user's current zone from the server's card table. For every local user it
    ''' takes the newest access-granted time and source name, maps the source name to a local reader
    ''' by name, and uses zone_2 of the door whose entry reader that is. The results are raised as
    ''' last-zone updates.
    ''' </summary>
    Private Function UpdateUsersOccupancy() As Boolean
        Dim bRet As Boolean = False
        Dim htReadersLocal As New Hashtable
        Dim htUsersLocal As New Hashtable
        Dim htZone As New Hashtable
        Dim conn As DbConnection = Nothing
        Dim listUserLastZone As New List(Of Ralvaria.Models.BaseData)
        Dim dtReaders As New DataTable
        Try
            'create hashtable of the readers by name
            conn = g_dbConn.CreateDbConnection("")
            conn.Open()
            htUsersLocal = GetTableMappingsIntoHashTable("users", "external_id", False, conn)
            htReadersLocal = GetTableMappingsIntoHashTable("readers", "name", False, conn)
            htZone = GetTableMappingsIntoHashTable("zones", "external_id", False, conn)

            'get the doors - need for calculation
            dtReaders = g_dbConn.GetDataTableBySQL(sSQLReadersXPE, conn, Nothing, "")

        Catch ex As Exception

        Finally
            conn.Close()
            conn.Dispose()
        End Try
        ' A new server connection is opened per user. Keys of htUsersLocal are local external ids;
        ' RemoveDMPrefix strips the data manager prefix to get the server's CardHolder_ID.
        For Each item In htUsersLocal
            Dim de As DictionaryEntry
            de = CType(item, DictionaryEntry)
            Dim sqlCon As SqlClient.SqlConnection = Nothing
            Try
                ' ReaderID and ReaderName both alias the last granted source name, which
                ' MapUserLastZone matches against local reader names. TOP 1 with a descending time
                ' keeps only the latest card of the cardholder.
                Dim sqlstr As Object = "SELECT TOP 1 LastAccessGranted_Time as AccessTime,LastAccessGranted_SourceName as ReaderID, LastAccessGranted_SourceName as ReaderName,CardHolder_ID  from card where CardHolder_ID= @CardHolderID ORDER BY LastAccessGranted_Time DESC"
                sqlCon = New SqlClient.SqlConnection(m_sPremiSysConnectionString)
                sqlCon.Open()
                Dim cmd As New SqlClient.SqlCommand(CStr(sqlstr), sqlCon)
                cmd.Parameters.AddWithValue("@CardHolderID", RemoveDMPrefix(de.Key))
                Dim reader As SqlClient.SqlDataReader = cmd.ExecuteReader()
                If Not reader Is Nothing AndAlso reader.HasRows Then
                    While reader.Read
                        Dim obj As UserLastZoneData = MapUserLastZone(reader, htReadersLocal, htZone, dtReaders)
                        If Not obj Is Nothing Then
                            listUserLastZone.Add(obj)
                        End If
                        ' bRet follows the most recent user that either returned rows (True) or
                        ' threw (False). Users with no rows leave it unchanged.
                        bRet = True
                    End While
                End If

            Catch ex As Exception
                bRet = False
            Finally
                If Not sqlCon Is Nothing Then
                    If sqlCon.State <> ConnectionState.Closed Then
                        sqlCon.Close()
                        sqlCon.Dispose()
                    End If
                    conn = Nothing
                End If
            End Try
        Next
        ' When nothing was mapped the method reports failure, even if every query succeeded.
        If listUserLastZone.Count > 0 Then
            RaiseUsersLastZoneUpdated(listUserLastZone, False)
            listUserLastZone.Clear()
        Else
            bRet = False
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Readers are kept only when some door references them. Every door is read through the query
    ''' service into lstExternalDoors, which is ByRef and reused by UpdateDoors. Each enumerated
    ''' reader is then matched against a door's primary or alternate reader id, so a reader on no
    ''' door is left out of the list given to GetDeletedRecords.
    ''' </summary>
    Private Function UpdateReaders(ByRef lstExternalDoors As List(Of Door)) As Boolean
        Dim lstOut As New List(Of BaseData)
        Dim bRet As Boolean = True

        Try
            'get the readers from PremiSys
            If Not _queryApi Is Nothing Then
                Dim readersDictionary As Dictionary(Of Short, String) = _queryApi.DoorEnumerate(m_sUserName, m_sPassword)
                If Not readersDictionary Is Nothing AndAlso readersDictionary.Count > 0 Then
                    For Each record As KeyValuePair(Of Short, String) In readersDictionary
                        Dim dr As Door = _queryApi.DoorRead(m_sUserName, m_sPassword, record.Key)
                        If Not dr Is Nothing Then
                            lstExternalDoors.Add(dr)
                        Else
                            RaiseLoggedEvent("Cannot fetch Door : " & record.Key, LOG_TYPE.ERROR)
                        End If
                    Next
                Else
                    RaiseLoggedEvent("No doors have been fetched from PremiSys ", LOG_TYPE.ERROR)
                End If

                Dim dictPremiSysData As Dictionary(Of Short, String) = _queryApi.ReaderEnumerate(m_sUserName, m_sPassword)
                If Not dictPremiSysData Is Nothing AndAlso dictPremiSysData.Count > 0 Then
                    For Each record As KeyValuePair(Of Short, String) In dictPremiSysData
                        ' Example: a door with ReaderReaderId 4 and AltReaderReaderId 9 picks up
                        ' readers 4 and 9, and reader 12, on no door, is skipped. The first
                        ' matching door wins.
                        Dim dr As Door = lstExternalDoors.Find(Function(i) (i.ReaderReaderId = record.Key OrElse i.AltReaderReaderId = record.Key))
                        If Not dr Is Nothing Then
                            ' MapReaderData stores the door's node id as external_data.
                            ' UpdateGroupsReaders later relies on that to find a reader from the
                            ' SQL DoorID.
                            Dim rd As ReaderData = MapReaderData(record, dr)
                            If Not rd Is Nothing Then
                                lstOut.Add(rd)
                            End If
                        End If
                    Next
                Else
                    RaiseLoggedEvent("No Reader have been fetched from PremiSys ", LOG_TYPE.ERROR)
                End If
            Else
                RaiseLoggedEvent("Query API not instantiated ", LOG_TYPE.ERROR)
            End If

            'fire event
            If bRet Then
                Dim lstDeleted As List(Of BaseData) = GetDeletedRecords("readers", lstOut, True)
                If lstDeleted.Count > 0 Then
                    RaiseReadersRemoved(lstDeleted)
                End If
                If lstOut.Count > 0 Then
                    RaiseReadersUpdated(lstOut)
                    lstOut.Clear()
                End If
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Error in getting Readers " & ex.ToString, LOG_TYPE.ERROR)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Maps remote doors to DoorData and resolves zones and readers to local ids through prefixed
    ''' external ids. A non-empty lstExternalDoors from UpdateReaders is used with each door's node
    ''' id and name. Otherwise doors are enumerated and read again, using the enumeration key and
    ''' value as id and name.
    ''' </summary>
    Private Function UpdateDoors(lstExternalDoors As List(Of Door)) As Boolean
        Dim bRet As Boolean = True

        Dim htLocalZones As New Hashtable
        Dim htLocalReaders As New Hashtable
        Dim lstOut As New List(Of BaseData)
        Dim conn As DbConnection = Nothing
        Try
            'create hashtable of the zones by name
            conn = g_dbConn.CreateDbConnection("")
            conn.Open()
            htLocalZones = GetTableMappingsIntoHashTable("zones", "external_id", False, conn)
            htLocalReaders = GetTableMappingsIntoHashTable("readers", "external_id", False, conn)
        Catch ex As Exception
        Finally
            If Not conn Is Nothing Then
                If conn.State <> ConnectionState.Closed Then
                    conn.Close()
                    conn.Dispose()
                End If
                conn = Nothing
            End If
        End Try

        Try
            If Not lstExternalDoors Is Nothing AndAlso lstExternalDoors.Count > 0 Then
                For Each door In lstExternalDoors
                    Dim dr As DoorData = MapDoorData(door, door.Node.NodeId, door.Node.Name, htLocalZones, htLocalReaders)
                    If Not dr Is Nothing Then
                        lstOut.Add(dr)
                    End If

                Next
            Else
                'get the doors from PremiSys
                If Not _queryApi Is Nothing Then
                    Dim doorsDictionary As Dictionary(Of Short, String) = _queryApi.DoorEnumerate(m_sUserName, m_sPassword)
                    If Not doorsDictionary Is Nothing AndAlso doorsDictionary.Count > 0 Then
                        For Each record As KeyValuePair(Of Short, String) In doorsDictionary
                            RaiseLoggedEvent("Door to be fetched  : Key " & record.Key & " ,value : " & record.Value, LOG_TYPE.DEBUG)
                            Dim dr As DoorData
                            Dim door As Door = _queryApi.DoorRead(m_sUserName, m_sPassword, record.Key)
                            If Not door Is Nothing Then
                                dr = MapDoorData(door, record.Key, record.Value, htLocalZones, htLocalReaders)
                                If Not dr Is Nothing Then
                                    lstOut.Add(dr)
                                End If
                            Else
                                RaiseLoggedEvent("Cannot fetch Door : " & record.Key, LOG_TYPE.ERROR)
                            End If

                        Next
                    Else
                        RaiseLoggedEvent("No doors have been fetched from PremiSys ", LOG_TYPE.ERROR)
                    End If
                Else
                    RaiseLoggedEvent("Query API not instantiated ", LOG_TYPE.ERROR)
                End If
            End If

            If bRet Then
                Dim lstDeleted As List(Of BaseData) = GetDeletedRecords("doors", lstOut, True)
                If lstDeleted.Count > 0 Then
                    RaiseDoorsRemoved(lstDeleted)
                End If
            End If

            If lstOut.Count > 0 Then
                RaiseDoorsUpdated(lstOut, New List(Of String))
                lstOut.Clear()
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Error in getting Doors " & ex.ToString, LOG_TYPE.ERROR)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Builds access rules, one per group, door and timezone combination, from a direct query of
    ''' the server's SQL database rather than the services. Only rows from a successful query can
    ''' cause removals or updates.
    ''' </summary>
    Private Function UpdateGroupsReaders(lstDoors As List(Of BaseData), ByVal lstGroups As List(Of BaseData)) As Boolean
        Dim lstOut As New List(Of BaseData)
        Dim bRet As Boolean = True
        Dim htGroups As New Hashtable
        Dim htReaders As New Hashtable
        Dim htTimezones As New Hashtable
        Dim conn As DbConnection = Nothing
        Try
            conn = g_dbConn.CreateDbConnection("")
            conn.Open()
            htGroups = GetTableMappingsIntoHashTable("groups", "external_id", False, conn)

            ' Readers are keyed by external_data, which MapReaderData set to the door's node id.
            ' That lets the SQL DoorID column find the reader with no prefix.
            htReaders = GetTableMappingsIntoHashTable("readers", "external_data", False, conn)
            htTimezones = GetTableMappingsIntoHashTable("timezones", "external_id", False, conn)
        Catch ex As Exception
        Finally
            If Not conn Is Nothing Then
                If conn.State <> ConnectionState.Closed Then
                    conn.Close()
                    conn.Dispose()
                End If
                conn = Nothing
            End If
        End Try


        ' Joins each access group through its access levels and level-timezone rows to door
        ' readers. The namespace and reader-configuration filters are kept as given, and the CASE
        ' expressions turn the sentinel minimum activation and deactivation dates into NULL.
        Dim sSQL As String = " SELECT
            nAG.Name AS AccessGroup_Name, nag.node_id as GroupID,
            nAG.Description As AccessGroup_Desc,
            nDoor.Name AS DoorElevator_Name,nDoor.node_id as DoorID,
            'Door' AS DoorOrElevator,
            'N/A' AS FloorNumber,
            nTZ.Name AS TimeZone_Name,nTZ.node_id as TimezoneID,
            case AL.ActivationDate when '1/1/1753 00:00:00.000' then null else AL.ActivationDate end as ActivationDate,
            case AL.DeactivationDate when '1/1/1753 00:00:00.000' then null else AL.DeactivationDate end as DeactivationDate,
            nAG.Modified_Timestamp AS Mod_Date
    FROM AccessGroup AG
    JOIN Node nAG       ON  AG.AccessGroup_ID = nAG.Node_ID
    JOIN AccessGroupLevel AGL    ON  AG.AccessGroup_ID = AGL.AccessGroup_ID
    JOIN AccessLevel AL      ON  AGL.AccessLvl_ID = AL.AccessLvl_ID
    JOIN AccessLevelTimeZone ALTZ   ON  AL.AccessLvl_ID = ALTZ.AccessLvl_ID
    JOIN TimeZone TZ       ON  ALTZ.TimeZone_ID = TZ.TimeZone_ID
    JOIN Node nTZ       ON  TZ.TimeZone_ID = nTZ.Node_ID
    JOIN AccessControlReader DOOR   ON  ALTZ.ACR_ID = DOOR.ACR_ID
    JOIN Node nDoor       ON  DOOR.ACR_ID = nDoor.Node_ID
    WHERE nAG.Namespace_ID = 115
    AND  nTZ.Namespace_ID = 9
    AND  nDoor.Namespace_ID = 70
    AND  DOOR.Reader_Cfg_ID IN (0,1,2)"

        Dim conGroupsReaders As New SqlClient.SqlConnection(m_sPremiSysConnectionString)
        Try
            conGroupsReaders.Open()
            Dim cmd As New SqlClient.SqlCommand(sSQL, conGroupsReaders)
            Dim reader As SqlClient.SqlDataReader = cmd.ExecuteReader()
            If reader.HasRows Then
                While reader.Read
                    Dim mr As GroupReaderData = MapGroupReaderData(reader, htGroups, htReaders, htTimezones)
                    If Not mr Is Nothing Then
                        lstOut.Add(mr)
                    End If
                End While
            End If
        Catch ex As Exception
            bRet = False
            conGroupsReaders.Close()
        Finally
            conGroupsReaders.Close()
        End Try

        ' On a query failure bRet is False and nothing is raised, so an incomplete result set
        ' never produces removals.
        If bRet Then
            Dim lstDeleted As List(Of BaseData) = GetDeletedRecords("groups_readers", lstOut, True)
            If lstDeleted.Count > 0 Then
                RaiseGroupsReadersRemoved(lstDeleted)
            End If

            If lstOut.Count > 0 Then
                RaiseGroupsReadersUpdated(lstOut)
                lstOut.Clear()
            End If
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Groups come from the data service. A Nothing result is only logged: bRet stays True, so
    ''' GetDeletedRecords runs on an empty list.
    ''' </summary>
    Private Function UpdateGroups(lstGroups As List(Of BaseData)) As Boolean
        Dim bRet As Boolean = True
        Dim dictPremiSysData As New Dictionary(Of Short, String)

        'get the groups from premisys
        Dim accessGroups As List(Of IDAccessGroup) = _dataAPI.EnumerateAccessGroups(m_sUserName, m_sPassword)
        If Not accessGroups Is Nothing Then
            For Each record As IDAccessGroup In accessGroups
                Dim gr As GroupData = MapGroupData(record)
                If Not gr Is Nothing Then
                    lstGroups.Add(gr)
                End If
            Next
        Else
            RaiseLoggedEvent("Error in getting Access Groups ", LOG_TYPE.ERROR)
        End If

        If bRet Then
            Dim lstDeleted As List(Of BaseData) = GetDeletedRecords("groups", lstGroups, True)
            If lstDeleted.Count > 0 Then
                RaiseGroupsRemoved(lstDeleted)
            End If
        End If

        'fire the group event
        If lstGroups.Count > 0 Then
            RaiseGroupsUpdated(lstGroups)
            lstGroups.Clear()
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Collects cardholders and raises them as users. Partial mode reads the server's user journal
    ''' from the watermark: Deleted rows become removals and all other rows are fetched again from
    ''' the data service. Full mode enumerates every cardholder. Changed cardholders are left in
    ''' lstCardHolders for the badge step.
    ''' </summary>
    Private Function UpdateUsers(lstUsers As List(Of BaseData), Optional lstCardHolders As List(Of IDCardHolder) = Nothing, Optional bPartial As Boolean = False) As Boolean
        Dim bRet As Boolean = True
        Dim conn As DbConnection = Nothing
        Dim htUsers As New Hashtable
        Dim dictPremiSysData As New Dictionary(Of Short, String)
        Dim lstPremiSysData As New List(Of String)
        Dim lstDeletedCardholders As New List(Of BaseData)
        Dim conTrans As SqlClient.SqlConnection = Nothing
        Dim MaxUpdatedAtDate As DateTime = DateTime.MinValue     'keep track of max updated time from database
        ' A fresh list is created when none is given, so a caller that passes Nothing does not get
        ' the fetched cardholders back.
        If lstCardHolders Is Nothing Then
            lstCardHolders = New List(Of IDCardHolder)
        End If
        If bPartial Then
            Try
                conn = g_dbConn.CreateDbConnection("")
                conn.Open()
                htUsers = GetTableMappingsIntoHashTable("users", "external_id", False, conn)
            Catch ex As Exception
            Finally
                If Not conn Is Nothing Then
                    If conn.State <> ConnectionState.Closed Then
                        conn.Close()
                        conn.Dispose()
                    End If
                    conn = Nothing
                End If
            End Try

            ' Drops any mapping whose key is an empty external id, so rows without an id cannot
            ' match.
            htUsers.Remove("")
            ' The user journal lives in a database named CardHolders on the configured server and
            ' is reached with the same credentials, independent of dbname.
            Dim connectionString As String = "Data Source=" + m_sDbserver + ";Initial Catalog= CardHolders;User ID=" + m_sDbuser + ";Password=" + m_sDbpassword
            Dim sql As String
            Dim command As SqlClient.SqlCommand
            Dim reader As SqlClient.SqlDataReader
            Try
                conTrans = New SqlClient.SqlConnection(connectionString)
                conTrans.Open()
                ' The UTC watermark is converted to server-local time because Modified_TimeStamp
                ' is compared in that zone. With tz at UTC-8, a watermark of 18:00 UTC filters
                ' from 10:00. The >= makes the boundary row come back on the next run.
                sql = "SELECT CardHolder_ID, Action_Type, Modified_TimeStamp from UserJournalCardholders where Modified_TimeStamp >='" +
                    (TimeZoneInfo.ConvertTimeFromUtc(m_dtLastUserUpdatedTime, tz)).ToString("yyyy-MM-dd HH:mm:ss") + "'"
                command = New SqlClient.SqlCommand(sql, conTrans)
                reader = command.ExecuteReader()
                If Not reader Is Nothing AndAlso reader.HasRows Then
                    While reader.Read()
                        Dim actiontype As String = modGeneral.NullToString(reader("Action_Type"), "")
                        Dim cardholderId As String = modGeneral.NullToString(reader("CardHolder_ID"), "")
                        Dim modifiedTime As Date = modGeneral.NullToDate(reader("Modified_TimeStamp"))
                        If (actiontype.Equals("Deleted")) Then
                            lstPremiSysData.Add(cardholderId)
                            ' Looks up the local id by the raw CardHolder_ID. A miss yields
                            ' Nothing, which becomes 0 when assigned to an Integer.
                            Dim id As Integer = htUsers(cardholderId)
                            Dim data As New BaseData
                            data.id = id
                            data.external_id = cardholderId
                            lstDeletedCardholders.Add(data)
                        Else
                            ' Only cardholders the data service returns, and that are not already
                            ' in the list, move the watermark forward to their journal time.
                            Dim cardHolderFetched As IDCardHolder = _dataAPI.RetrieveCardholderByCardHolderID(m_sUserName, m_sPassword, cardholderId)
                            If Not cardHolderFetched Is Nothing Then
                                If Not lstCardHolders.Contains(cardHolderFetched) Then
                                    lstCardHolders.Add(cardHolderFetched)
                                    If MaxUpdatedAtDate < modifiedTime Then
                                        MaxUpdatedAtDate = modifiedTime
                                    End If
                                End If
                            End If
                        End If
                    End While
                End If
            Catch ex As Exception
            Finally
                conTrans.Close()
            End Try

        Else
            'get the users
            Dim retUsers As List(Of IDCardHolder) = _dataAPI.EnumerateCardHolders(m_sUserName, m_sPassword)

            For Each ch As IDCardHolder In retUsers
                Dim user = _dataAPI.RetrieveCardholderByCardHolderID(m_sUserName, m_sPassword, ch.CardHolderID) 'added as cardholder object was incomplete
                lstCardHolders.Add(user)
                MaxUpdatedAtDate = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert()
            Next
        End If
        'create a dictionary of user to reader id
        For Each user In lstCardHolders
            Dim user_data As UserData = MapUserData(user)
            If Not user_data Is Nothing Then
                lstUsers.Add(user_data)
            End If
        Next
        'update max updated_at
        If m_dtLastUserUpdatedTime < MaxUpdatedAtDate Then
            m_dtLastUserUpdatedTime = MaxUpdatedAtDate
            m_htSettings("last_user_updated") = m_dtLastUserUpdatedTime
            RaiseTableStateChangedFromDataManager("last_user_updated", m_dtLastUserUpdatedTime)
        End If
        If bRet Then
            ' Full runs derive removals from the whole fetched user list. Partial runs keep only
            ' the journal's Deleted rows, because their list holds just the changed users.
            If Not bPartial Then
                lstDeletedCardholders = GetDeletedRecords("users", lstUsers, True)
            End If
            If lstDeletedCardholders.Count > 0 Then
                RaiseUsersRemoved(lstDeletedCardholders)
            End If
        End If

        If lstUsers.Count > 0 Then
            RaiseUsersUpdated(lstUsers, Nothing)
            lstUsers.Clear()
        End If
        Return bRet

    End Function

    ''' <summary>
    ''' For each cardholder, loads the full server dataset and produces pictures from the
    ''' Cardholders table, badges from Cardholder_Card, and group memberships per badge. Partial
    ''' mode reads the card journal and merges in the cardholders UpdateUsers passed. Full mode
    ''' enumerates all cardholders.
    ''' </summary>
    Private Function UpdateBadgesPicturesAndUserGroups(Optional ByVal lstCardholder As List(Of IDCardHolder) = Nothing, Optional bPartial As Boolean = False) As Boolean
        Dim bRet As Boolean = True
        Dim conn As DbConnection = Nothing
        Dim lstPictures As New List(Of BaseData)
        Dim lstBadges As New List(Of BaseData)
        Dim dictPremiSysData As New Dictionary(Of Short, String)
        Dim htUsers As New Hashtable
        Dim htGroups As New Hashtable
        Dim lstGroupsUsers As New List(Of BaseData)
        Dim lstCardHolders As New List(Of IDCardHolder)
        Dim lstDeletedBadges As New List(Of BaseData)
        Dim conTrans As SqlClient.SqlConnection = Nothing
        Dim htBadges As New Hashtable
        Dim MaxUpdatedAtDate As DateTime = DateTime.MinValue
        Try
            conn = g_dbConn.CreateDbConnection("")
            conn.Open()
            htUsers = GetTableMappingsIntoHashTable("users", "external_id", False, conn)
            htGroups = GetTableMappingsIntoHashTable("groups", "external_id", False, conn)
            ' The badge-number lookup is only needed in partial mode, to turn journal deletions
            ' into local badge ids.
            If bPartial Then
                htBadges = GetTableMappingsIntoHashTable("badges", "badge_no", False, conn)
            End If

        Catch ex As Exception

        Finally
            If Not conn Is Nothing Then
                If conn.State <> ConnectionState.Closed Then
                    conn.Close()
                    conn.Dispose()
                End If
                conn = Nothing
            End If
        End Try

        RaiseLoggedEvent("Retrieving cardholder pictures and badges", Logging.LOG_TYPE.DEBUG)

        If bPartial Then
            Dim connectionString As String = m_sPremiSysConnectionString
            Dim sql As String
            Dim command As SqlClient.SqlCommand
            Dim reader As SqlClient.SqlDataReader
            Try
                conTrans = New SqlClient.SqlConnection(connectionString)
                conTrans.Open()
                ' Unlike the user journal, the card journal is read through
                ' m_sPremiSysConnectionString, so it uses dbname. The watermark is converted the
                ' same way as in UpdateUsers.
                sql = "SELECT CardHolder_ID,Card_Number, Action_Type, Modified_TimeStamp from UserJournalCard where Modified_TimeStamp >='" + (TimeZoneInfo.ConvertTimeFromUtc(m_dtLastBadgeUpdatedTime, tz)).ToString("yyyy-MM-dd HH:mm:ss") + "'"
                command = New SqlClient.SqlCommand(sql, conTrans)
                reader = command.ExecuteReader()
                If Not reader Is Nothing AndAlso reader.HasRows Then
                    While reader.Read()
                        Dim actiontype As String = modGeneral.NullToString(reader("Action_Type"), "")
                        Dim cardholderId As String = modGeneral.NullToString(reader("CardHolder_ID"), "")
                        Dim cardNumber As String = modGeneral.NullToString(reader("Card_Number"), "")
                        Dim modifiedTime As Date = modGeneral.NullToDate(reader("Modified_TimeStamp"))
                        If (actiontype.Equals("Deleted")) Then
                            ' A card number not in the local table gives id 0 for the removal
                            ' entry.
                            Dim badgeId As Integer = htBadges(cardNumber)
                            Dim bd As New BaseData
                            bd.id = badgeId
                            lstDeletedBadges.Add(bd)
                        Else
                            Dim cardHolderFetched As IDCardHolder = _dataAPI.RetrieveCardholderByCardHolderID(m_sUserName, m_sPassword, cardholderId)
                            If Not cardHolderFetched Is Nothing Then
                                If Not lstCardHolders.Contains(cardHolderFetched) Then
                                    lstCardHolders.Add(cardHolderFetched)
                                    If MaxUpdatedAtDate < modifiedTime Then
                                        MaxUpdatedAtDate = modifiedTime
                                    End If
                                End If
                            End If
                        End If
                    End While
                End If
            Catch ex As Exception
            Finally
                If Not (conTrans Is Nothing) AndAlso conTrans.State = ConnectionState.Open Then
                    conTrans.Close()
                End If
            End Try
        Else
            ' The full list comes straight from enumeration. The watermark is set to now because
            ' the whole set is being refreshed.
            lstCardHolders = _dataAPI.EnumerateCardHolders(m_sUserName, m_sPassword)
            MaxUpdatedAtDate = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert()
        End If

        'update the cardholder information fetched from journal table if it is partial update
        If Not lstCardholder Is Nothing AndAlso lstCardholder.Count > 0 Then
            For Each cardholder As IDCardHolder In lstCardholder
                If Not lstCardHolders.Contains(cardholder) Then
                    lstCardHolders.Add(cardholder)
                End If
            Next
        End If
        Try
            htUsers.Remove("")
            htGroups.Remove("")
            Dim de As DictionaryEntry

            If lstCardHolders.Count > 0 Then
                For Each cardholder As IDCardHolder In lstCardHolders
                    'fetch the whole dataset as API method give partial  data
                    Dim cardholderDataSet As DataSet = _dataAPI.RetrieveFullCardHolderDataByCardHolderId(m_sUserName, m_sPassword, cardholder.CardHolderID)
                    RaiseLoggedEvent("Retrieving cardholder info for id : " & cardholder.CardHolderID, LOG_TYPE.DEBUG)

                    If cardholderDataSet.Tables.Contains("Cardholders") Then
                        Dim cardholderTable As DataTable = cardholderDataSet.Tables("Cardholders")
                        For Each row As DataRow In cardholderTable.Rows

                            'enable this to log the datarow values
                            If m_bEnableDebugLogging Then
                                For i As Integer = 0 To row.ItemArray.Length - 1
                                    If Not IsDBNull(row.ItemArray(i)) Then
                                        RaiseLoggedEvent(cardholderTable.Columns(i).ColumnName + " : " + row.ItemArray(i).ToString, Logging.LOG_TYPE.DEBUG)
                                    Else
                                        RaiseLoggedEvent(cardholderTable.Columns(i).ColumnName + " : NULL", Logging.LOG_TYPE.DEBUG)
                                    End If
                                Next
                            End If
                            ' de carries the server cardholder id as Key and the local user id as
                            ' Value. MapPictureData, MapBadgeData and MapGroupUserData all read
                            ' it.
                            de.Key = cardholder.CardHolderID
                            de.Value = htUsers(GetExternalIDPrefix() & cardholder.CardHolderID.ToString)
                            Dim pd As PictureData = MapPictureData(row, de)
                            If Not pd Is Nothing Then
                                lstPictures.Add(pd)
                            End If
                        Next
                    End If

                    'Map card
                    If cardholderDataSet.Tables.Contains("Cardholder_Card") Then
                        Dim badgeTable As DataTable = cardholderDataSet.Tables("Cardholder_Card")
                        For Each badgeRow As DataRow In badgeTable.Rows
                            'process badges
                            Dim bd As BadgeData = MapBadgeData(badgeRow, de)
                            If Not bd Is Nothing Then
                                lstBadges.Add(bd)
                                RaiseLoggedEvent("Badge added for cardholder id : " & cardholder.CardHolderID, Logging.LOG_TYPE.DEBUG)

                                'user group data for user_id and badge_id
                                Dim grpList As List(Of IDAccessGroup) = _dataAPI.EnumerateAccessGroupsPerCardHolder(m_sUserName, m_sPassword, Integer.Parse(de.Key), Integer.Parse(bd.badge_no))
                                For Each grp As IDAccessGroup In grpList
                                    ' Example: group 8 on badge "17_5001" gives membership
                                    ' external_id "8_17_5001". The local group id is found through
                                    ' the prefixed group id.
                                    Dim ugd As GroupUserData = MapGroupUserData(grp, bd.external_id, de, htGroups.Item(GetExternalIDPrefix() & grp.AccessGroupID.ToString))
                                    If Not ugd Is Nothing Then
                                        lstGroupsUsers.Add(ugd)
                                    End If
                                Next
                            Else
                                RaiseLoggedEvent("Error in mapping badges for id : " & cardholder.CardHolderID, Logging.LOG_TYPE.DEBUG)
                            End If
                            ' Each processed card row sets the watermark to the current UTC time,
                            ' replacing any journal time collected above.
                            MaxUpdatedAtDate = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert()
                        Next
                    End If
                Next

                'update last journal times
                If m_dtLastBadgeUpdatedTime < MaxUpdatedAtDate Then
                    m_dtLastBadgeUpdatedTime = MaxUpdatedAtDate
                    m_htSettings("last_badge_updated") = m_dtLastBadgeUpdatedTime
                    RaiseTableStateChangedFromDataManager("last_badge_updated", m_dtLastBadgeUpdatedTime)
                End If
            End If

            If bRet Then
                ' Full runs derive badge removals from the whole badge list. Partial runs keep
                ' only the journal's Deleted rows.
                If Not bPartial Then
                    lstDeletedBadges = GetDeletedRecords("badges", lstBadges, True)
                End If
                If lstDeletedBadges.Count > 0 Then
                    RaiseBadgesRemoved(lstDeletedBadges)
                End If
                ' Picture and membership removals are computed only in full runs, since a partial
                ' run sees only the changed cardholders.
                If Not bPartial Then
                    Dim lstDeletedPics As List(Of BaseData) = GetDeletedRecords("pictures", lstPictures, True)
                    If lstDeletedPics.Count > 0 Then
                        RaisePicturesRemoved(lstDeletedPics)
                    End If
                    Dim lstDeletedGrpsUsers As List(Of BaseData) = GetDeletedRecords("groups_users", lstGroupsUsers, True)
                    If lstDeletedGrpsUsers.Count > 0 Then
                        RaiseGroupsUsersRemoved(lstDeletedGrpsUsers)
                    End If
                End If

            End If
            If lstBadges.Count > 0 Then
                RaiseBadgesUpdated(lstBadges)
                lstBadges.Clear()
            End If
            If lstPictures.Count > 0 Then
                RaisePicturesUpdated(lstPictures)
                lstPictures.Clear()
            End If

            If lstGroupsUsers.Count > 0 Then
                RaiseGroupsUsersUpdated(lstGroupsUsers)
                lstGroupsUsers.Clear()
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Exception in UpdateBadgesAndPhotos : " + ex.Message, LOG_TYPE.ERROR)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Timezones come from the query service as id-to-name pairs of access_timezone objects, and
    ''' ids of 0 or below are dropped. An exception sets bRet to False, which skips removals but
    ''' still raises anything collected before it.
    ''' </summary>
    Private Function UpdateTimezones() As Boolean
        Dim bRet As Boolean = True
        Dim lstOut As New List(Of BaseData)
        Dim premiSysTimezoneAccessObjectsDictionary As New Dictionary(Of Short, String)
        Dim timezoneAccessObjectType As AccessObjectType = AccessObjectType.access_timezone
        Try
            'get the timezones from PremiSys
            If Not _queryApi Is Nothing Then
                premiSysTimezoneAccessObjectsDictionary = _queryApi.EnumerateTypeObjects(m_sUserName, m_sPassword, timezoneAccessObjectType)
                If Not premiSysTimezoneAccessObjectsDictionary Is Nothing AndAlso premiSysTimezoneAccessObjectsDictionary.Count > 0 Then
                    For Each premiSysTimezoneAccessObject As KeyValuePair(Of Short, String) In premiSysTimezoneAccessObjectsDictionary
                        RaiseLoggedEvent("Timezone to be fetched  : Key " & premiSysTimezoneAccessObject.Key & " ,value : " & premiSysTimezoneAccessObject.Value, LOG_TYPE.DEBUG)
                        Dim timezone = MapTimezoneData(premiSysTimezoneAccessObject)
                        If Not timezone Is Nothing Then
                            lstOut.Add(timezone)
                        End If
                    Next
                Else
                    RaiseLoggedEvent("Cannot fetch Timezone", LOG_TYPE.ERROR)
                End If

            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Exception in getting Timezone Data : " & ex.Message, LOG_TYPE.ERROR)
        End Try

        If bRet Then
            Dim lstDeleted As List(Of BaseData) = GetDeletedRecords("timezones", lstOut, True)
            If lstDeleted.Count > 0 Then
                RaiseTimezonesRemoved(lstDeleted)
            End If
        End If

        If lstOut.Count > 0 Then
            RaiseTimezonesUpdated(lstOut)
            lstOut.Clear()
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Reads intervals for every timezone already in the local table. Disabled intervals are
    ''' skipped, and each enabled one is numbered per timezone. An interval that fails is logged and
    ''' skipped, and other failures are only logged, so bRet stays True and removals are still
    ''' computed from what was collected.
    ''' </summary>
    Private Function UpdateTimezoneIntervals() As Boolean
        Dim bRet As Boolean = True
        Dim conn As DbConnection = Nothing
        Dim htTimezones As New Hashtable
        Dim lstOut As New List(Of BaseData)
        Dim premiSysTimezoneIntervalDictionary As Dictionary(Of Short, String)

        Try
            conn = g_dbConn.CreateDbConnection("")
            conn.Open()
            htTimezones = GetTableMappingsIntoHashTable("timezones", "external_id", False, conn)
        Catch ex As Exception
        Finally
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
        End Try
        Try
            If Not _queryApi Is Nothing Then
                ' Keys are prefixed external ids, stripped before calling the service. Values are
                ' local timezone ids and become each interval's timezone_id.
                For Each zoneName In htTimezones
                    premiSysTimezoneIntervalDictionary = _queryApi.EnumerateIntervalsForTimeZone(m_sUserName, m_sPassword, RemoveDMPrefix(zoneName.key))
                    ' The counter restarts at 1 for each timezone and advances only for enabled
                    ' intervals. Intervals 31 enabled, 32 disabled and 33 enabled give "31_1" and
                    ' "33_2".
                    Dim timezoneIntervalCount As Integer = 1
                    If Not premiSysTimezoneIntervalDictionary Is Nothing AndAlso premiSysTimezoneIntervalDictionary.Count > 0 Then
                        For Each premiSysTimezoneIntervalAccessObject As KeyValuePair(Of Short, String) In premiSysTimezoneIntervalDictionary
                            Try
                                RaiseLoggedEvent("Timezone Interval to be fetched  : Key " & premiSysTimezoneIntervalAccessObject.Key & " ,value : " & premiSysTimezoneIntervalAccessObject.Value, LOG_TYPE.DEBUG)
                                Dim timezoneInterval = _queryApi.TimeZoneIntervalRead(m_sUserName, m_sPassword, premiSysTimezoneIntervalAccessObject.Key)
                                If Not timezoneInterval Is Nothing Then
                                    If timezoneInterval.Enable Then

                                        Dim timezoneIntervalData As TimezoneIntervalData = MapTimezoneIntervalData(timezoneInterval, zoneName.Value, premiSysTimezoneIntervalAccessObject.Key, timezoneIntervalCount)
                                        lstOut.Add(timezoneIntervalData)
                                        timezoneIntervalCount = timezoneIntervalCount + 1
                                    End If
                                Else
                                    RaiseLoggedEvent("Cannot fetch Interval for Timezone : " & premiSysTimezoneIntervalAccessObject.Key, LOG_TYPE.ERROR)
                                End If
                            Catch ex As Exception
                                RaiseLoggedEvent("Cannot fetch Interval for Timezone : " & premiSysTimezoneIntervalAccessObject.Key, LOG_TYPE.ERROR)
                            End Try
                        Next   'intervals loop
                    Else
                        RaiseLoggedEvent("Cannot fetch TimezoneIntervals", LOG_TYPE.ERROR)
                    End If
                Next 'timezone
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Exception in getting Timezone Interval Data : " & ex.Message, LOG_TYPE.ERROR)
        End Try
        If bRet Then
            Dim lstDeleted As List(Of BaseData) = GetDeletedRecords("timezone_intervals", lstOut, True)
            If lstDeleted.Count > 0 Then
                RaiseTimezoneIntervalsRemoved(lstDeleted)
            End If
        End If

        If bRet Then
            If lstOut.Count > 0 Then
                RaiseTimezoneIntervalsUpdated(lstOut)
                lstOut.Clear()
            End If
        End If


        Return bRet
    End Function

    ''' <summary>
    ''' Keeps only positive zone ids, with the id as external_id and the name from the enumeration.
    ''' </summary>
    Private Function MapZoneData(item As KeyValuePair(Of Short, String)) As BaseData
        Dim z As New ZoneData
        If item.Key > 0 Then
            z.external_id = item.Key
            z.name = item.Value
        Else
            z = Nothing
        End If
        Return z
    End Function

    ''' <summary>
    ''' Resolves zones and readers to local ids through prefixed keys; a missing key leaves the
    ''' field at the lookup's Nothing. The primary reader fills both entry and exit, and an
    ''' alternate reader then overrides exit. Example: reader 4 only gives entry and exit both equal
    ''' to reader 4's local id, while reader 4 plus alternate 9 gives exit equal to reader 9's.
    ''' </summary>
    Private Function MapDoorData(item As Door, id As Short, name As String, htZones As Hashtable, htReaders As Hashtable) As BaseData
        Dim dr As New DoorData
        Try
            If Not item Is Nothing Then
                dr.external_id = id
                dr.name = name
                If item.AntiPassbackAreaInId.HasValue AndAlso item.AntiPassbackAreaInId > 0 Then
                    dr.zone_1_id = htZones.Item(GetExternalIDPrefix() & item.AntiPassbackAreaInId.ToString)
                End If
                If item.AntiPassbackAreaToId.HasValue AndAlso item.AntiPassbackAreaToId > 0 Then
                    dr.zone_2_id = htZones.Item(GetExternalIDPrefix() & item.AntiPassbackAreaToId.ToString)
                End If
                If item.ReaderReaderId.HasValue AndAlso item.ReaderReaderId > 0 Then
                    dr.external_entry_reader_id = htReaders.Item(GetExternalIDPrefix() & item.ReaderReaderId.ToString)
                    dr.external_exit_reader_id = htReaders.Item(GetExternalIDPrefix() & item.ReaderReaderId.ToString)
                End If
                If item.AltReaderReaderId.HasValue AndAlso item.AltReaderReaderId > 0 Then
                    dr.external_exit_reader_id = htReaders.Item(GetExternalIDPrefix() & item.AltReaderReaderId.ToString)
                End If
            Else
                dr = Nothing
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Error in Door Mapping : " & ex.ToString, LOG_TYPE.ERROR)
        End Try

        Return dr
    End Function

    ''' <summary>
    ''' Maps the access group id and name, and keeps the site id as external_data.
    ''' </summary>
    Private Function MapGroupData(item As IDAccessGroup) As BaseData
        Dim g As New GroupData
        If Not item Is Nothing Then
            g.external_id = item.AccessGroupID
            g.name = item.Name
            g.external_data = item.SiteID
        Else
            g = Nothing
        End If
        Return g
    End Function

    ''' <summary>
    ''' Keeps only positive reader ids. external_data holds the door's node id, which
    ''' UpdateGroupsReaders matches on.
    ''' </summary>
    Private Function MapReaderData(item As KeyValuePair(Of Short, String), dr As Door) As BaseData
        Dim rdr As New ReaderData
        If item.Key > 0 Then
            rdr.external_id = item.Key
            rdr.name = item.Value
            rdr.external_data = dr.Node.NodeId
        Else
            rdr = Nothing
        End If
        Return rdr
    End Function

    ''' <summary>
    ''' Example: GroupID 12, DoorID 7 and TimezoneID 3 give external_id "12_7_3". The reader is
    ''' looked up by the raw DoorID, while group and timezone use prefixed ids.
    ''' </summary>
    Private Function MapGroupReaderData(dr As SqlClient.SqlDataReader, htGroups As Hashtable, htReaders As Hashtable, htTimezones As Hashtable) As BaseData
        Dim gr As New GroupReaderData
        If Not dr Is Nothing Then
            gr.external_id = dr("GroupID") & "_" & dr("DoorID") & "_" & dr("TimezoneID")
            gr.reader_id = htReaders(modGeneral.NullToString(dr("DoorID"), ""))
            gr.group_id = htGroups(GetExternalIDPrefix() & modGeneral.NullToString(dr("GroupID"), ""))
            gr.timezone_id = htTimezones(GetExternalIDPrefix() & modGeneral.NullToString(dr("TimezoneID"), ""))
        Else
            gr = Nothing
        End If
        Return gr
    End Function

    ''' <summary>
    ''' Copies identity, validity dates, contact and address fields. EmployeeNumber goes through
    ''' NullToString so a missing value becomes empty.
    ''' </summary>
    Private Function MapUserData(usr As IDCardHolder) As BaseData
        Dim u As New UserData
        If Not usr Is Nothing Then
            u.external_id = usr.CardHolderID
            u.first_name = usr.FirstName
            u.last_name = usr.LastName
            u.mi = usr.MI
            u.start_date = usr.StartDate
            u.end_date = usr.EndDate
            u.email = usr.EmailAddress
            u.telephone = usr.HomePhone
            u.telephone_cell = usr.MobilePhone
            u.employee_no = modGeneral.NullToString(usr.EmployeeNumber, "")
            u.address_line_1 = usr.Address
            u.address_city = usr.City
            u.address_zip = usr.PostalCode
        Else
            u = Nothing
        End If
        Return u
    End Function

    ''' <summary>
    ''' An embedded photo column wins. Otherwise PhotoShare is read as a file under m_photolocation,
    ''' for example "C:\Photos\" plus "12.jpg" gives "C:\Photos\12.jpg". Without either, or on a
    ''' read error, the result is Nothing and the cardholder gets no picture.
    ''' </summary>
    Private Function MapPictureData(dr As DataRow, ht As DictionaryEntry) As BaseData
        Dim ph As New PictureData
        Try
            If Not IsDBNull(dr("photo")) Then
                ph.external_id = ht.Key
                ph.user_id = ht.Value
                ph.picture = dr("photo")
            ElseIf (Not IsDBNull(dr("PhotoShare"))) Then
                If (String.IsNullOrEmpty(m_photolocation)) Then
                    RaiseLoggedEvent("Specify photo location to fetch image for user " & ht.Value, Logging.LOG_TYPE.ERROR)
                    ph = Nothing
                Else
                    ph.external_id = ht.Key
                    ph.user_id = ht.Value
                    If (m_photolocation.EndsWith(Path.DirectorySeparatorChar.ToString()) OrElse m_photolocation.EndsWith(Path.AltDirectorySeparatorChar.ToString())) Then
                        m_photolocation = m_photolocation.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
                    End If
                    Dim fullPhotoPath As String = Path.Combine(m_photolocation, dr("PhotoShare").ToString())
                    ph.picture = ConvertImageToByteArray(fullPhotoPath)
                End If
            Else
                RaiseLoggedEvent("Picture info is null for user id : " & ht.Value, Logging.LOG_TYPE.DEBUG)
                ph = Nothing
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Error in fetching employee pic : " & ht.Value & " - " & ex.Message, LOG_TYPE.ERROR)
            ph = Nothing
        End Try

        Return ph
    End Function

    ''' <summary>
    ''' The card number must be present. external_data first takes the cardholder id and is then
    ''' replaced by the IsPrimary flag. A deactivation date earlier than now fills invalid with an
    ''' expiry message carrying that date.
    ''' </summary>
    Private Function MapBadgeData(dr As DataRow, ht As DictionaryEntry) As BaseData
        Dim i As New BadgeData
        If Not dr("Card_Number") Is Nothing Then
            i.external_data = ht.Key
            i.external_id = ht.Key & "_" & NullToString(dr("Card_Number"), "")
            i.user_id = ht.Value
            i.badge_no = NullToString(dr("Card_Number"), "")
            If Not IsDBNull(dr("IssueDate")) Then
                i.activation_date = dr("IssueDate")
            End If
            If Not IsDBNull(dr("DeactivationDate")) Then
                i.expiration_date = dr("DeactivationDate")
                If (i.expiration_date < DateTime.Now) Then
                    i.invalid = "EXPIRATION DATE EXCEEDED: " & modGeneral.NullToDate(dr("DeactivationDate")).ToShortDateString()
                End If
            End If
            i.external_data = modGeneral.NullToBoolean(dr("IsPrimary"))
        Else
            i = Nothing
        End If
        Return i
    End Function

    ''' <summary>
    ''' The membership id joins the access group id to the badge's external id, so each card gets
    ''' its own row per group.
    ''' </summary>
    Private Function MapGroupUserData(item As IDAccessGroup, cardIdExternal As String, ht As DictionaryEntry, grpId As Integer) As BaseData
        Dim u As New GroupUserData
        If Not item Is Nothing Then
            u.external_id = item.AccessGroupID & "_" & cardIdExternal
            u.user_id = ht.Value
            u.group_id = grpId
            u.external_data = item.SiteID
        Else
            u = Nothing
        End If
        Return u
    End Function


    Private Function MapTimezoneData(item As KeyValuePair(Of Short, String)) As BaseData
        Dim z As New TimezoneData
        If item.Key > 0 Then
            z.external_id = item.Key
            z.name = item.Value
        Else
            z = Nothing
        End If
        Return z
    End Function

    ''' <summary>
    ''' Copies start and end times and turns the Days set into seven weekday flags. StartTime and
    ''' EndTime must have values, or .Value throws.
    ''' </summary>
    Private Function MapTimezoneIntervalData(item As TimeZoneInterval, timezoneId As Integer, intervalId As String, intervalnum As Integer) As BaseData
        Dim z As New TimezoneIntervalData
        Dim dayList As New List(Of DayOfWeek)

        If Not item Is Nothing Then
            z.start_time = item.StartTime.Value
            z.end_time = item.EndTime.Value
            z.monday = IIf(item.Days.Contains(DayOfWeek.Monday), True, False)
            z.tuesday = IIf(item.Days.Contains(DayOfWeek.Tuesday), True, False)
            z.wednesday = IIf(item.Days.Contains(DayOfWeek.Wednesday), True, False)
            z.thursday = IIf(item.Days.Contains(DayOfWeek.Thursday), True, False)
            z.friday = IIf(item.Days.Contains(DayOfWeek.Friday), True, False)
            z.saturday = IIf(item.Days.Contains(DayOfWeek.Saturday), True, False)
            z.sunday = IIf(item.Days.Contains(DayOfWeek.Sunday), True, False)
            z.external_id = intervalId & "_" & intervalnum
            z.timezone_id = timezoneId
        Else
            z = Nothing
        End If
        Return z
    End Function

    ''' <summary>
    ''' Maps a card row to a last-zone record. The source name must match a local reader name to set
    ''' the reader. The current zone is zone_2 of the first door whose entry reader is that reader,
    ''' or -1 when zone_2 is null. Rows without an access time later than the minimum date return
    ''' Nothing.
    ''' </summary>
    Public Function MapUserLastZone(dr As SqlClient.SqlDataReader, htReaders As Hashtable, htZone As Hashtable, dtReaders As DataTable) As UserLastZoneData
        Dim u As New UserLastZoneData

        If Not dr Is Nothing Then
            u.external_id = GetExternalIDPrefix() & dr("CardHolder_ID")
            Dim accessTime As DateTime?
            Dim lastreaderId As String = dr("ReaderID")
            If Not String.IsNullOrEmpty(lastreaderId) AndAlso Not htReaders Is Nothing AndAlso htReaders.ContainsKey(lastreaderId) Then
                u.last_seen_reader_id = htReaders.Item(lastreaderId)
                Dim rowFilter As String = "entryReaderId = '" & htReaders.Item(lastreaderId) & "'"
                Dim rdr() As DataRow = dtReaders.Select(rowFilter)
                If rdr.Length > 0 Then
                    u.current_zone_id = NullToInteger(rdr(0).Item("zone_2_id"), -1)
                End If
            End If
            accessTime = dr("AccessTime")
            If accessTime.HasValue AndAlso accessTime > CDate("01/01/0001") Then
                u.last_seen_timestamp = accessTime
            Else
                u = Nothing
            End If
        Else
            u = Nothing
        End If
        Return u
    End Function

    ''' <summary>
    ''' Requires a valid connection and at least one of activity pull or occupancy pull. Otherwise
    ''' it logs and returns without starting. The base watching is started before subscribing to
    ''' live transactions.
    ''' </summary>
    Public Overrides Sub StartWatchingTables()
        Dim sErr As String = ""
        If Not GetStatus(sErr) Then
            RaiseLoggedEvent("Error on connection : " & sErr, Logging.LOG_TYPE.ERROR)
            Exit Sub
        End If

        If Not (m_bActivitiesFromDM Or m_bPullOccupancy) Then
            RaiseLoggedEvent("PremiSys DM Needs to Pull Occupancy or Activites to Watch Tables", Logging.LOG_TYPE.ERROR)
            Exit Sub
        End If

        m_bSoftwareEventsEnabled = True
        MyBase.StartWatchingTables()

        StartEventSubscription()
    End Sub

    ''' <summary>
    ''' Clears the flag and unsubscribes before stopping the base watching, the reverse of the start
    ''' order.
    ''' </summary>
    Public Overrides Sub StopWatchingTables()
        m_bSoftwareEventsEnabled = False

        StopEventSubscription()

        MyBase.StopWatchingTables()
    End Sub


    ''' <summary>
    ''' Subscribes with the configured credentials and then attaches Callback_TransactionEvent.
    ''' Failures are logged, not thrown, so watching continues without live events.
    ''' </summary>
    Private Sub StartEventSubscription()
        Try
            If m_bIgnoreSSLErrors Then
                ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf AcceptAllCertifications)
            End If
            If Not _transactionApi Is Nothing Then
                _transactionApi.Subscribe(m_sUserName, m_sPassword)
                RaiseLoggedEvent("Starting Event Subscription to " & m_sServerIP, LOG_TYPE.DEBUG)
                AddHandler _transactionApi.Callback.TransactionEvent, AddressOf Callback_TransactionEvent
                RaiseLoggedEvent("Event Subscription Created and Attempting to Connect to Server", LOG_TYPE.DEBUG)
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Error Subscribing Events:" & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        End Try
    End Sub

    Private Sub StopEventSubscription()
        Try
            If m_bIgnoreSSLErrors Then
                ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf AcceptAllCertifications)
            End If

            If Not _transactionApi Is Nothing Then
                _transactionApi.Unsubscribe()
                RaiseLoggedEvent("Stopped Event Subscription to " & m_sServerIP, LOG_TYPE.DEBUG)
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Error Stopping Event Subscription:" & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        End Try
    End Sub


    ''' <summary>
    ''' With the message queue enabled, the transaction is only enqueued, and
    ''' ProcessMessageQueueSoftwareEventList handles it later. Otherwise it is processed at once
    ''' into a local list that is raised there.
    ''' </summary>
    Sub Callback_TransactionEvent(transaction As IDenticard.APIClient.TransactionAPI.TransactionDetails, timestamp As DateTime)
        Dim lstActivities As New List(Of BaseData)
        ' save the transaction to the message queue when it is enabled
        If (m_bEnableMSMQ) Then
            'raise this event to add the object in the message queue
            Dim sErr As String = ""
            InsertSoftwareEventObjectIntoMessageQueue(transaction, sErr, False)
            Return
        End If
        ProcessMessage(lstActivities, transaction)
    End Sub

    ''' <summary>
    ''' Loads local doors keyed by name, plus the user and badge lookups, then skips duplicates and
    ''' raises the mapped activity. A failed lookup load leaves empty tables, so the activity maps
    ''' without door, user or badge ids.
    ''' </summary>
    Private Sub ProcessMessage(ByRef lstActivities As List(Of BaseData), transaction As IDenticard.APIClient.TransactionAPI.TransactionDetails)
        Dim conn As DbConnection = Nothing
        Dim htUsers As New Hashtable
        Dim htBadges As New Hashtable
        Dim htDoors As New Hashtable
        Dim htReaders As New Hashtable

        Try
            conn = g_dbConn.CreateDbConnection("")
            conn.Open()
            'get all the doors from the local database
            Dim sSQL As String
            sSQL = "Select external_id, id, name, zone_1_id, zone_2_id, external_entry_reader_id FROM doors WHERE external_id Is Not NULL "
            Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSQL, conn, Nothing, "")
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    Dim door As New DoorData
                    door.id = dr("id")
                    door.name = dr("name")
                    door.external_id = CStr(dr("external_id"))
                    door.zone_1_id = dr("zone_1_id")
                    door.zone_2_id = dr("zone_2_id")
                    door.external_entry_reader_id = dr("external_entry_reader_id")
                    htDoors(dr("name")) = door
                Next dr
            End If

            htUsers = GetTableMappingsIntoHashTable("users", "external_id", False, conn)
            htBadges = GetTableMappingsIntoHashTable("badges", "badge_no", False, conn)

        Catch ex As Exception

        Finally
            If Not conn Is Nothing Then
                If conn.State <> ConnectionState.Closed Then
                    conn.Close()
                    conn.Dispose()
                End If
                conn = Nothing
            End If
        End Try
        ' check if a duplicate message that is already processed
        If Not checkDuplicateMessage(transaction, conn) Then
            Dim activityData As BaseData = MapActivityData(transaction, htUsers, htBadges, htDoors)
            If Not activityData Is Nothing Then
                lstActivities.Add(activityData)
            End If

            If lstActivities.Count > 0 Then
                RaiseMessageQueueDataChanged(lstActivities)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True, meaning skip, for transactions with no usable card number. It also returns
    ''' True when an activity with the same prefixed external id, or the same badge number and UTC
    ''' timestamp, already exists. An exception returns False, so the transaction is processed.
    ''' </summary>
    Private Function checkDuplicateMessage(tran As TransactionDetails, conn As DbConnection) As Boolean

        Dim bRet As Boolean = False
        Dim cardholderDetails As CardholderDetails
        Try
            cardholderDetails = tran.Cardholder
            Dim cardNumber As String = cardholderDetails.CardNumber

            If String.IsNullOrEmpty(cardholderDetails.CardNumber) OrElse cardholderDetails.CardNumber = -1 Then
                bRet = True
                Return bRet
            End If

            Dim sourceId As String = tran.SourceID
            ' Transaction time is server-local. Marking it Unspecified and converting with tz
            ' gives the same UTC ticks that MapActivityData builds into the external id.
            Dim universalTime = TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(tran.TransactionTime, DateTimeKind.Unspecified), tz)
            Dim ticks As Long = modGeneral.NullToDate(universalTime).Ticks
            Dim externalIdForMessage As String = cardholderDetails.CardNumber & "_" & ticks & "_" & sourceId
            Dim sSQL As String = "SELECT * FROM badge_activities WHERE deleted_at IS NULL AND external_id = '" & GetExternalIDPrefix() & externalIdForMessage & "'"
            Dim sErr As String = ""
            Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSQL, conn, Nothing, sErr)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                bRet = True
                RaiseLoggedEvent("Event Already Existing in badge_activities:  ", LOG_TYPE.INFORMATION)
                Return bRet
            Else
                ' Second check: any activity for this badge at the same UTC instant, matched to
                ' seven fractional digits.
                Dim dup_id = g_dbConn.ExecuteScalarQuery("SELECT id from badge_activities where badge_no=" & cardNumber & " AND timestamp='" & Format(modGeneral.NullToDate(universalTime), "yyyy-MM-dd HH:mm:ss.FFFFFFF") & "'", "", conn, Nothing, "")

                If dup_id > 0 Then
                    bRet = True
                    Return bRet
                End If
            End If

        Catch ex As Exception
            'nothing
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Builds a badge activity from a live transaction. The user comes from the prefixed cardholder
    ''' id, the badge from the card number, and the door, reader and zones from the local door whose
    ''' name equals SourceName. Example: card 1234 from source 5 gives external_id "1234_&lt;UTC
    ''' ticks&gt;_5".
    ''' </summary>
    Private Function MapActivityData(transaction As IDenticard.APIClient.TransactionAPI.TransactionDetails, htUsers As Hashtable, htBadges As Hashtable, htDoors As Hashtable) As BaseData
        Dim ad As New BadgeActivityData
        ad.timestamp = transaction.GmtTime

        ad.notes = transaction.Description
        Dim cardholderDetails As CardholderDetails = transaction.Cardholder
        ad.user_id = htUsers.Item(GetExternalIDPrefix() & cardholderDetails.CardholderId.ToString)
        ad.badge_no = cardholderDetails.CardNumber
        ad.badge_id = htBadges.Item(cardholderDetails.CardNumber.ToString)
        ad.user_name = cardholderDetails.FirstName & " " & cardholderDetails.LastName


        Dim sourceId As String = transaction.SourceID
        Dim universalTime = TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(transaction.TransactionTime, DateTimeKind.Unspecified), tz)
        Dim ticks As Long = modGeneral.NullToDate(universalTime).Ticks
        Dim externalIdForMessage As String = cardholderDetails.CardNumber.ToString & "_" & ticks & "_" & sourceId
        ad.external_id = externalIdForMessage

        Dim dr As DoorData = htDoors.Item(transaction.SourceName)
        If Not dr Is Nothing Then
            ad.door_id = dr.id
            ad.reader_id = dr.external_entry_reader_id
            ad.zone_start_id = dr.zone_1_id
            ad.zone_end_id = dr.zone_2_id
        End If

        ' Only descriptions containing "Access Granted" or "Access Denied" produce an activity.
        ' Any other transaction returns Nothing and is dropped.
        If transaction.Description.Contains("Access Granted") Then
            ad.entry_granted = True
        ElseIf transaction.Description.Contains("Access Denied") Then
            ad.entry_granted = False
        Else
            ad = Nothing
        End If

        Return ad
    End Function


    ''' <summary>
    ''' Sends local activities that have no external id and are not processed, in batches of 100
    ''' ordered by updated_at. Each row goes through AddActivity, and its local id is put into
    ''' external_id before the batch is raised as sent.
    ''' </summary>
    Public Overrides Function SendXPressEntryActivitiesToDM(sender As Object) As Boolean
        If Not m_bActivitiesToDM Then
            Return False
        End If

        RaiseLoggedEvent("Entering SendXPressEntryActivitiesToDM", Logging.LOG_TYPE.DEBUG)

        Dim sErr As String = ""
        Dim recCount As Integer = 1
        ' The loop ends only when a batch returns fewer than 100 rows or an exception sets
        ' recCount to 0. A full batch of 100 queries again, while 37 stops after raising.
        While recCount > 0
            Dim sSQLActivities As String = "Select * from badge_activities INNER JOIN doors On badge_activities.door_id = doors.id " &
              "LEFT OUTER JOIN badges On badge_activities.badge_id = badges.id " &
              " WHERE (badge_activities.external_id Is NULL Or badge_activities.external_id = '') " &
              " AND (badge_activities.processed = 0)" &
              " ORDER BY badge_activities.updated_at ASC " &
              " LIMIT " & 100 & " "

            Dim drs As DataRowCollection = Nothing
            Dim lstOut As New List(Of BaseData)
            Dim conn As DbConnection = Nothing
            Dim trans As DbTransaction = Nothing
            RaiseLoggedEvent("DB Query:  " & sSQLActivities, LOG_TYPE.DEBUG)
            Try
                conn = g_dbConn.CreateDbConnection("")
                conn.Open()
                drs = g_dbConn.GetDataRowsBySQL(sSQLActivities, conn, Nothing, "")
                recCount = drs.Count

                'cycle through these records, do the needed database update, the send the response back up to the controller
                For Each dr As DataRow In drs
                    Dim insertedAt As Date = dr("updated_at")


                    Dim adBadge As ActivityData = New BadgeActivityData(dr)
                    ' A failed send is only logged, and the activity is still added to the list
                    ' raised as sent.
                    Dim AddActResult As ACTIVITY_RESULT = AddActivity(adBadge, sender, sErr, conn, trans)
                    If AddActResult <> ACTIVITY_RESULT.success Then
                        RaiseLoggedEvent("Error in SendXPressEntryActivitiesToDM: " & sErr, Logging.LOG_TYPE.ERROR)
                    End If

                    adBadge.external_id = dr("id")

                    lstOut.Add(adBadge)
                Next

            Catch ex As Exception
                RaiseLoggedEvent("Error in SendXPressEntryActivitiesToDM: " & vbCrLf & ex.Message, Logging.LOG_TYPE.ERROR)
                recCount = 0
            Finally
                If Not conn Is Nothing Then
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                    End If
                    conn.Dispose()
                    conn = Nothing
                End If
            End Try

            If lstOut.Count > 0 Then
                RaiseXPEActivitiesSent(lstOut)
            End If

            If recCount < 100 Then
                recCount = 0
            End If

        End While

    End Function

    ''' <summary>
    ''' Chooses which server reader to report, maps the activity to a transaction type and code, and
    ''' sends it through the activity client. Missing door or reader data gives document_not_found,
    ''' a failed door query gives db_error, connect or send failures give send_failed, and
    ''' exceptions give invalid_request.
    ''' </summary>
    Public Overrides Function AddActivity(obj As ActivityData, sender As Object, ByRef sErr As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As ACTIVITY_RESULT
        Dim iRet As ACTIVITY_RESULT = ACTIVITY_RESULT.success
        Dim readerExtId As String = ""
        Dim sReaderID As String
        Dim lTransactionCode As Integer = 0
        Dim lTransactionType As Integer = 0

        'discover whether to send data to entry reader or exit reader
        ' Here the door details are fetched and reader external id is queried from the readers table.
        'For muster data or any unsolicited readers, the reader external id is used to query readers table.
        Dim dt As DataRowCollection
        ' Equal zones, muster and verify activities use the activity's own reader. Door movements
        ' pick the reader from the door: if the door's zone_2 equals the activity's end zone it is
        ' an entry, otherwise an exit. Example: door zones 3 to 5 with end zone 5 uses the entry
        ' reader, and end zone 3 uses the exit reader.
        If obj.zone_start_id = obj.zone_end_id OrElse TypeOf (obj) Is MusterActivityData OrElse TypeOf (obj) Is VerifyActivityData Then
            readerExtId = obj.reader_id
        Else
            If String.IsNullOrEmpty(obj.door_id) OrElse obj.door_id = -1 Then
                sErr = "Door Not Found from Activity"
                Return ACTIVITY_RESULT.document_not_found
            End If

            dt = g_dbConn.GetDataRowsBySQL("SELECT * from doors where id=" & obj.door_id, conn, trans, sErr)

            If dt Is Nothing Then
                Return ACTIVITY_RESULT.db_error
            Else
                If dt.Count = 1 Then
                    If NullToInteger(dt.Item(0).Item("zone_2_id"), -1) = obj.zone_end_id Then
                        readerExtId = NullToString(dt.Item(0).Item("external_entry_reader_id"), "") 'Entry
                    Else
                        readerExtId = NullToString(dt.Item(0).Item("external_exit_reader_id"), "")   'Exit
                    End If
                Else
                    sErr = "Activity invalid doors data."
                    Return ACTIVITY_RESULT.document_not_found
                End If
            End If

            If String.IsNullOrEmpty(readerExtId) Then
                sErr = "Reader External ID is Empty"
                Return ACTIVITY_RESULT.document_not_found
            End If
        End If

        ' Reads the server-side external_id of the local reader row whose id is readerExtId. That
        ' value is sent as the reader id.
        sReaderID = g_dbConn.GetFieldFromDB("readers", "id = " & readerExtId, g_dbConn.ConnectionString, "external_id", Nothing, conn, trans)

        If String.IsNullOrEmpty(sReaderID) Then
            iRet = ACTIVITY_RESULT.document_not_found
            sErr &= "Reader Record not found from field id.  reader_id=" & obj.reader_id
        End If
        'get the transaction code
        lTransactionCode = 0
        lTransactionType = 0
        If TypeOf (obj) Is MusterActivityData Then
            lTransactionType = PremisysTransactionTypes.Mustering
            If obj.user_id = -1 Then
                lTransactionCode = PremisysMusterTransactionCodes.Mustering_Card_Not_in_Controller_Database
            Else
                lTransactionCode = PremisysMusterTransactionCodes.Mustering_Successful
            End If
        Else
            ' A user_id of -1 means the badge has no matching user, which becomes AccessDenied
            ' with the not-in-controller-database code. Known users get EntryExit, and the code
            ' comes from BuildPremisysTransaction.
            If obj.user_id = -1 Then
                'This is a badge scanned that is 
                'not in PremiSys
                lTransactionType = PremisysTransactionTypes.AccessDenied
                lTransactionCode = PremisysAccessDeniedTransactionCodes.Access_Denied_Card_Not_In_Controller_Database
            Else
                lTransactionType = PremisysTransactionTypes.EntryExit
                BuildPremisysTransaction(obj, lTransactionCode, lTransactionType)
            End If
        End If
        If iRet = ACTIVITY_RESULT.success Then
            Dim idUser As Long = 0
            ' The badge number must parse as a Long to be sent. Otherwise the activity counts as
            ' document_not_found.
            Dim bRet As Boolean = Long.TryParse(obj.badge_no, idUser)

            If Not bRet Then
                sErr &= "Badge # is not a number: " & obj.badge_no
                iRet = ACTIVITY_RESULT.document_not_found
            End If
            If bRet Then
                Dim sOut As String = ""
                RaiseLoggedEvent("Sending Identicard Activity Via API: " & vbCrLf & "hostname:port : " & m_sServerIP & ":" & m_sQueryPort & vbCrLf & "username : " & m_sUserName _
                                 & vbCrLf & sOut & "badge: " & idUser & vbCrLf & "ACR_ID: " & sReaderID & vbCrLf &
                          "timestamp: " & obj.timestamp & vbCrLf & "transCode: " & lTransactionCode & vbCrLf & "transType: " & lTransactionType, LOG_TYPE.DEBUG)

                Try
                    ' bRet is reused: after IdenticardAPIInstance it reports whether the client
                    ' opened, and after SendActivity whether the send succeeded.
                    Dim client As RalvariaActivityServiceClient = IdenticardAPIInstance(bRet, sErr)
                    If bRet Then
                        bRet = client.SendActivity(idUser, sReaderID, obj.timestamp, lTransactionCode, lTransactionType)
                    Else
                        iRet = ACTIVITY_RESULT.send_failed
                    End If

                    If bRet Then
                        iRet = ACTIVITY_RESULT.success
                    Else
                        iRet = ACTIVITY_RESULT.send_failed
                    End If
                Catch ex As Exception
                    sErr = ex.Message
                    iRet = ACTIVITY_RESULT.invalid_request
                End Try
            End If
        End If

        Return iRet

    End Function

    ''' <summary>
    ''' Cached activity client, reused across calls while its state is Opened.
    ''' </summary>
    Private _ralvariaActivityService As RalvariaActivityServiceClient = Nothing
    ''' <summary>
    ''' Tries up to twice to get an opened client, rebuilding it before each attempt when it is not
    ''' open. bRet and sErr report the last attempt, and the client is returned even when opening
    ''' failed.
    ''' </summary>
    Private Function IdenticardAPIInstance(ByRef bRet As Boolean, ByRef sErr As String) As RalvariaActivityServiceClient
        For i As Integer = 0 To 1
            CreateIdenticardClient(m_sServerIP, "")

            Try
                If _ralvariaActivityService.State <> CommunicationState.Opened Then
                    _ralvariaActivityService.Open()
                End If
                bRet = True
                Exit For
            Catch ex As Exception
                bRet = False
                sErr = "Error Connecting to server" & vbCrLf & ex.Message
                Continue For
            End Try
        Next
        Return _ralvariaActivityService

    End Function
    ''' <summary>
    ''' Discards any client that is not Opened and builds a new one. The client uses the query port
    ''' over net.tcp with transport security plus username message credentials, reliable sessions, a
    ''' seven-second open timeout and chain-trust service certificate validation.
    ''' </summary>
    Private Sub CreateIdenticardClient(sServer As String, sDomain As String)
        If Not _ralvariaActivityService Is Nothing Then
            If _ralvariaActivityService.State <> CommunicationState.Opened Then
                _ralvariaActivityService.Abort()
                _ralvariaActivityService.Close()
                _ralvariaActivityService = Nothing
            End If
        End If

        If _ralvariaActivityService Is Nothing Then
            Dim endP As New EndpointAddress(New Uri("net.tcp://" & m_sServerIP & ":" & m_sQueryPort & "/RalvariaActivity"), EndpointIdentity.CreateDnsIdentity("IDENTICARD_CERT"), New AddressHeader() {})

            Dim srvBinding As NetTcpBinding = New NetTcpBinding(SecurityMode.TransportWithMessageCredential)
            srvBinding.Name = "NetTcpBinding_IRalvariaActivityService"
            srvBinding.Security.Mode = SecurityMode.TransportWithMessageCredential
            srvBinding.Security.Message.ClientCredentialType = MessageCredentialType.UserName
            srvBinding.ReliableSession.Enabled = True

            _ralvariaActivityService = New RalvariaActivityServiceClient(srvBinding, endP)

            'changing the default open timeout from a minute to seven seconds
            _ralvariaActivityService.Endpoint.Binding.OpenTimeout = New System.TimeSpan(0, 0, 7)
            _ralvariaActivityService.ClientCredentials.ServiceCertificate.Authentication.CertificateValidationMode = X509CertificateValidationMode.ChainTrust
            SetupCredentials(_ralvariaActivityService.ClientCredentials, sDomain)
        End If
    End Sub

    ''' <summary>
    ''' With a non-empty domain the user name gets the domain and backslashes in front. Callers here
    ''' pass an empty domain, so the plain user name is used.
    ''' </summary>
    Private Sub SetupCredentials(clientCredentials As ClientCredentials, sDomain As String)
        clientCredentials.UserName.UserName = IIf(sDomain.Length > 0, sDomain & "\\" & m_sUserName, m_sUserName)
        clientCredentials.UserName.Password = m_sPassword
    End Sub

    ''' <summary>
    ''' Picks the denial code by searching the upper-cased notes in a fixed order, and the first
    ''' match wins. Example: notes "Card expired" give Card_Expired, and "Invalid facility code"
    ''' gives the facility code and switches the type to AccessDenied. Notes with none of the
    ''' phrases fall back to access never allowed at this reader.
    ''' </summary>
    Private Sub BuildPremisysTransaction(obj As BadgeActivityData, ByRef iTransactionCode As Integer, ByRef iTType As PremisysTransactionTypes)
        If obj.user_id = -1 Then
            iTransactionCode = PremisysAccessDeniedTransactionCodes.Access_Denied_Card_Not_In_Controller_Database
            Exit Sub
        End If
        If obj.entry_granted Then
            iTransactionCode = PremisysEntryTransactionCodes.Access_Granted_Door_Used
            Exit Sub
        End If
        'must be denied
        Dim sNotes As String = NullToString(obj.notes, "")
        If sNotes.ToUpper.Contains("EXPIRED") Then
            iTransactionCode = PremisysEntryTransactionCodes.Access_Denied_Card_Expired
            Exit Sub
        End If
        If sNotes.ToUpper.Contains("INACTIVE") Then
            iTransactionCode = PremisysEntryTransactionCodes.Access_Denied_Card_Inactive
            Exit Sub
        End If
        If sNotes.ToUpper.Contains("NOT ACTIVE YET") Then
            iTransactionCode = PremisysEntryTransactionCodes.Access_Denied_Card_Activation_Date_Not_Reached
            Exit Sub
        End If
        If sNotes.ToUpper.Contains("NOT AT THIS TIME") Then
            iTransactionCode = PremisysEntryTransactionCodes.Access_Denied_Invalid_Time
            Exit Sub
        End If
        If sNotes.ToUpper.Contains("DENY ANTIPASSBACK") Then
            iTransactionCode = PremisysEntryTransactionCodes.Access_Denied_Antipassback_Violation
            Exit Sub
        End If
        If sNotes.ToUpper.Contains("INVALID FACILITY CODE") Then
            iTransactionCode = PremisysAccessDeniedTransactionCodes.Access_Denied_Invalid_Facility_Code
            iTType = PremisysTransactionTypes.AccessDenied
            Exit Sub
        End If
        'general denial
        iTransactionCode = PremisysEntryTransactionCodes.Access_Denied_Access_Never_Allowed_at_this_Reader
    End Sub

    ''' <summary>
    ''' Builds the query, data and transaction service URLs from the server address and ports, and
    ''' initialises the shared singletons. It then treats the connection as good only when the user
    ''' validates as Valid. Exceptions from URL parsing or the services are not caught here.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False

        Dim sdu As New ServiceUrlHelper(m_sServerIP)

        Dim QueryAPIUrl As String = sdu.QueryApiUrl(Integer.Parse(m_sQueryPort))
        Dim DataApiUrl As String = sdu.DataApiUrl(m_sDataPort)
        _dataAPI = DataService.Instance
        _dataAPI.InitDataAPIClient("DataAPIEndPoint", DataApiUrl)
        _queryApi = QueryService.Instance
        _queryApi.InitQueryAPIClient("QueryAPIEndpoint", QueryAPIUrl)

        Dim TransactionApiUrl As String = sdu.TransactionApiUrl(m_sTransactionPort)
        _transactionApi = TransactionService.Instance
        _transactionApi.HostAddress = TransactionApiUrl

        'test that you get a user validation result of 0, which is UserValidationResult=Valid
        Dim idenResult As UserValidationResult = _queryApi.ValidateUser(m_sUserName, m_sPassword)

        If idenResult = UserValidationResult.Valid Then
            bRet = True
        Else
            bRet = False
            sErr = "Connection failed - Cannot validate user."
        End If

        Return bRet

    End Function

    ''' <summary>
    ''' Opens and closes one connection with m_sPremiSysConnectionString to test direct database
    ''' access. On failure it returns the message in sErr and writes it to the database log.
    ''' </summary>
    Public Function GetDBConnection(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False
        Try
            Dim sqlconnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(m_sPremiSysConnectionString)
            sqlconnection.Open()
            bRet = True
            sqlconnection.Close()
        Catch ex As Exception
            bRet = False
            sErr = ex.Message
            DatabaseLogger.AddToDatabaseLog(ex.Message, LOG_TYPE.ERROR, LOG_SOURCE.DATA_MANAGER)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Throws when the file is missing or unreadable, and MapPictureData catches that and skips the
    ''' picture.
    ''' </summary>
    Function ConvertImageToByteArray(imagePath As String) As Byte()
        Return File.ReadAllBytes(imagePath)
    End Function

    Function IgnoreSSL() As Boolean
        Return m_bIgnoreSSLErrors
    End Function

    ''' <summary>
    ''' Returns True for every certificate and error set. It is the callback installed when
    ''' m_bIgnoreSSLErrors is True.
    ''' </summary>
    Private Shadows Function AcceptAllCertifications(ByVal sender As Object, ByVal certification As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return True
    End Function


    Private Shadows Function RejectUnsignedCertifications(ByVal sender As Object, ByVal certification As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return False
    End Function


End Class
