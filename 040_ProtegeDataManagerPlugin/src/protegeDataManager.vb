' Synchronises a Protege server, reached over WCF, with the local database, and sends local badge
' and muster activity back to it as events. Each update entry point checks the server with
' GetStatus. It then pulls schedules, areas, doors and readers, access levels and area groups, and
' users in that order, because later mappers look up local IDs of rows raised by earlier steps.
' GetDataFromProtege and FindDataFromProtege handle paging, sites and retries, the Map functions
' turn record XML into BaseData, and the Update functions raise updated and removed lists.
' SetSettings feeds the shared client, logon and cursor fields.
Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Encryption
Imports system.math
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports ProtegeDataManagerPlugin.GXSV
Imports ProtegeDataManagerPlugin.GXWCF2
Imports System.ServiceModel
Imports System.Xml
Imports System.Xml.Linq
Imports System.IO
Imports System.Data.OleDb
''' <summary>
''' Local lookups throughout prepend GetExternalIDPrefix() to server IDs, so the stored external_id
''' is the prefixed form of the IDs the Map functions assign.
''' </summary>
Public Class protegeDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' Prefix of the exception text cEventData throws for an unparsable timestamp. The activity and
    ''' last-zone mappers search the message for it, so they log only this kind of parse failure and
    ''' drop events of other types without a log line.
    ''' </summary>
    Private Const INVALID_TIMESTAMP_ERROR_MSG = "Invalid Timestamp: "
    ''' <summary>
    ''' Equals Int32.MaxValue; GetPictures applies the same bound literally when it skips image IDs.
    ''' </summary>
    Private Const INVALID_DATA = 2147483647
    ''' <summary>
    ''' Turns a numeric error code from the service into readable text for log lines. Only the codes
    ''' listed here get text. Codes that exist in ERROR_CODES but have no case (2, 3 and 10) fall to
    ''' the default, as do codes outside it, so 3 yields "UNKNOWN ERROR. Code ID=3". Callers pass
    ''' Long codes, which narrow implicitly to Integer.
    ''' </summary>
    Private Function GetErrorTextFromCode(iCode As Integer) As String
        Dim sErr As String = ""

        Select Case iCode
            Case Is = ERROR_CODES.DOWNLOAD_SERVER_IS_NOT_RUNNING
                sErr = "Download Server is not Running"
            Case Is = ERROR_CODES.DUPLICATE_FACILITY_CARD_NUMBER
                sErr = "Duplicate Facility Card Number"
            Case Is = ERROR_CODES.ACCESS_DENIED
                sErr = "Access Denied"
            Case Is = ERROR_CODES.CONNECTION_LOST
                sErr = "Connection Lost"
            Case Is = ERROR_CODES.DATABASE_REPORT_OF_QUERY_FAILED
                sErr = "Database Report of Query Failed"
            Case Is = ERROR_CODES.FAILED_TO_CONNECT_TO_DATABASE
                sErr = "Failed to Connect to Database"
            Case Is = ERROR_CODES.LICENSE_FAILURE
                sErr = "License Failure"
            Case Is = ERROR_CODES.XML_PARSING_ERROR_OR_EMPTY_DATA_IN_XML_STRING
                sErr = "XML Parsing Error or Empty Data in XML String"
            Case Is = ERROR_CODES.DUPLICATE_RECORD_RELATED_TO_ACTIVE_DIRECTORY
                sErr = "Duplicate Record Related to Active Directory"
            Case Is = ERROR_CODES.DATABASE_INITIALIZATION_FAILED
                sErr = "Database Initialization Failed"
            Case Is = ERROR_CODES.DUPLICATE_BOOKING
                sErr = "Duplicate Booking"
            Case Is = ERROR_CODES.DATA_IS_ASSOCIATED_WITH_AN_INVALID_RECORD_GROUP
                sErr = "Data is Associated with an Invalid Record Group"
            Case Else
                sErr = "UNKNOWN ERROR. Code ID=" & iCode
        End Select

        Return sErr
    End Function

    ''' <summary>
    ''' Error codes as the service reports them in its error-code out parameter. Callers initialise
    ''' their code variable to -1, so -1 means the service set no code.
    ''' </summary>
    Private Enum ERROR_CODES
        ACCESS_DENIED = 5
        CONNECTION_LOST = 8
        DOWNLOAD_SERVER_IS_NOT_RUNNING = -6
        DUPLICATE_FACILITY_CARD_NUMBER = 1
        DELETING_AN_EVENT_HAS_FAILED = 2
        DUPLICATE_PIN = 3
        DUPLICATE_RECORD_RELATED_TO_ACTIVE_DIRECTORY = 4
        LICENSE_FAILURE = 7
        DELETE_FIRMWARE_COMMAND_FAILED = 10
        XML_PARSING_ERROR_OR_EMPTY_DATA_IN_XML_STRING = 11
        FAILED_TO_CONNECT_TO_DATABASE = 13
        DATABASE_INITIALIZATION_FAILED = 14
        DATABASE_REPORT_OF_QUERY_FAILED = 15
        DUPLICATE_BOOKING = 50
        DATA_IS_ASSOCIATED_WITH_AN_INVALID_RECORD_GROUP = 108
    End Enum

    ''' <summary>
    ''' Table numbers passed as the table argument of ListRecords, FindRecords, GetRecord and
    ''' AddRecord. A member's ToString also appears in the progress log lines, so renaming a member
    ''' changes log text.
    ''' </summary>
    Private Enum TABLEIDS
        USERS = 100
        ACCESS_LEVELS = 101
        DOORS = 102
        SITES = 103
        OPERATORS = 104
        CONTROLLERS = 105
        DOOR_GROUPS = 106
        SCHEDULES = 107
        INPUTS = 108
        DOOR_TYPES = 109
        AREAS = 110
        KEYPADS = 111
        AREA_GROUPS = 112
        REPORTS = 238
        RECORD_GROUPS = 244
        CREDENTIAL_TYPES = 290
        IMAGES = 501
        SOAP_EVENT = 503
    End Enum

    ''' <summary>
    ''' Shared service client. CreateServerClient creates it lazily and CloseServiceClient drops it
    ''' whenever settings change, so the next call rebuilds it against the new endpoint.
    ''' </summary>
    Private _serviceClient As Service1Client
    ''' <summary>
    ''' Newest LastModified value seen on a user. It starts at a fixed early value so the first
    ''' partial search covers every user. It is loaded from, and written back to, the
    ''' user_modified_at setting.
    ''' </summary>
    Private m_dtUserModifiedAt As New DateTime(1970, 1, 1)
    Private m_dtLastDoorModification As New DateTime(1970, 1, 1)
    Private m_dtLastGroupModification As New DateTime(1970, 1, 1)
    Private m_dtLastScheduleModification As New DateTime(1970, 1, 1)
    Private m_dtLastAreaModification As New DateTime(1970, 1, 1)

    ''' <summary>
    ''' Endpoint and credential settings copied from m_htSettings by SetSettings. CreateServerClient
    ''' and CreateLogon read them on each call, so the endpoint values take effect once the client
    ''' is rebuilt.
    ''' </summary>
    Private m_sRemoteAddress As String = ""
    Private m_sPort As String = ""
    Private m_sPath As String = ""
    Private m_bUseHttps As Boolean = False
    Private m_sUsername As String = ""
    Private m_sPassword As String = ""
    ''' <summary>
    ''' Chooses between sending the password as a Base64 hash with LogonType 1 or as plain text with
    ''' LogonType 0; see CreateLogon.
    ''' </summary>
    Private m_bEncrypt As Boolean = False
    ''' <summary>
    ''' When set, full record XML and mapping progress are logged with LOG_TYPE.ERROR.
    ''' </summary>
    Private m_bDebugPrintXML As Boolean = False
    ''' <summary>
    ''' Cursor for event downloads: the highest event ID already processed. UpdateGenericTable
    ''' passes it to GetLatestEvents as the start point and raises it afterwards. The activity and
    ''' occupancy pulls share it, and it is persisted as the last_event setting.
    ''' </summary>
    Private m_iLastEventRecord As Integer = 0
    ''' <summary>
    ''' Positive site IDs parsed from the comma-separated SiteID setting. Every table download loops
    ''' over them, and an empty list makes GetDataFromProtege return Nothing.
    ''' </summary>
    Private m_lSiteIDs As New List(Of Integer)
    ''' <summary>
    ''' Record-group filter sent with ListRecords for every table except doors and areas. It is -1
    ''' when unset or unparsable.
    ''' </summary>
    Private m_iRecordGroupID As Integer = -1
    ''' <summary>
    ''' Credential type IDs, kept as strings, whose user credentials become badges in MapBadges. The
    ''' match is an exact string comparison and Split does not trim, so a setting like "1, 2" keeps
    ''' " 2" with its leading space.
    ''' </summary>
    Private m_lsCredentialTypeIDs As New List(Of String)
    ''' <summary>
    ''' Pairs parsed from ReportIDs entries of the form "a:b", with the first number as Key and the
    ''' second as Value. GetEvents calls GetLatestEvents once per pair, passing the Key as the
    ''' request timeout and the Value as the record-group table argument.
    ''' </summary>
    Private m_lReportIDs As New List(Of KeyValuePair(Of Integer, Integer))

    ''' <summary>
    ''' Whether BuildXMLString escapes the user, reader and group names before inserting them into
    ''' the event XML. It defaults to True when the setting is absent.
    ''' </summary>
    Private m_bEscapeSpecialChars As Boolean = True
    ''' <summary>
    ''' Chooses which schedule a door-group grant uses in MapGroupsReaders. True takes the schedule
    ''' stored with each door in the door group; False takes the schedule on the access-level entry.
    ''' It starts True and no code in this class assigns it.
    ''' </summary>
    Private m_bUseDoorGroupSchedule As Boolean = True

    Public Sub New()
        MyBase.New()

    End Sub

    ''' <summary>
    ''' Builds and opens the shared client. A WCF client in the Faulted state cannot be reused, so
    ''' it is aborted and discarded first. The endpoint joins the scheme, RemoteAddress, Port, path
    ''' and the fixed Service.svc name. With HTTPS the binding uses transport security, otherwise
    ''' none.
    ''' </summary>
    Private Sub CreateServerClient()
        If _serviceClient IsNot Nothing AndAlso _serviceClient.State = CommunicationState.Faulted Then
            _serviceClient.Abort()
            _serviceClient.Close()
            _serviceClient = Nothing
        End If

        If _serviceClient Is Nothing Then
            Dim endpointAddr As EndpointAddress = Nothing

            If m_bUseHttps Then
                endpointAddr = New EndpointAddress("https://" & m_sRemoteAddress & ":" & m_sPort & "/" & m_sPath & "/Service.svc")
            Else
                endpointAddr = New EndpointAddress("http://" & m_sRemoteAddress & ":" & m_sPort & "/" & m_sPath & "/Service.svc")
            End If


            If m_bUseHttps Then
                Dim binding As New BasicHttpBinding(BasicHttpSecurityMode.Transport)
                ' Message and buffer quotas are raised to Int32.MaxValue on both bindings because
                ' full record XML and image bytes can exceed the small WCF default quotas.
                binding.MaxReceivedMessageSize = Int32.MaxValue
                binding.MaxBufferPoolSize = Int32.MaxValue
                binding.MaxBufferSize = Int32.MaxValue

                _serviceClient = New Service1Client(binding, endpointAddr)
            Else
                Dim bindingBasic As New BasicHttpBinding(BasicHttpSecurityMode.None)
                bindingBasic.MaxReceivedMessageSize = Int32.MaxValue
                bindingBasic.MaxBufferPoolSize = Int32.MaxValue
                bindingBasic.MaxBufferSize = Int32.MaxValue

                _serviceClient = New Service1Client(bindingBasic, endpointAddr)
            End If

        End If

        ' A newly built client is opened here, and so is an existing client that is neither
        ' faulted nor already open.
        If _serviceClient.State <> CommunicationState.Opened Then
            _serviceClient.Open()
        End If

    End Sub

    ''' <summary>
    ''' Returns the shared client, rebuilding or reopening it first when it is missing or not
    ''' Opened. Every service call in the class goes through here, so a dropped connection is
    ''' re-established on the next call.
    ''' </summary>
    Private Function ServiceInstance() As Service1Client
        If _serviceClient Is Nothing OrElse _serviceClient.State <> CommunicationState.Opened Then
            CreateServerClient()
        End If
        Return _serviceClient
    End Function

    ''' <summary>
    ''' Discards the client so the next ServiceInstance call builds a new one. SetSettings calls it
    ''' so that changed endpoint settings are picked up.
    ''' </summary>
    Public Sub CloseServiceClient()
        If _serviceClient IsNot Nothing Then
            _serviceClient.Abort()
            _serviceClient.Close()
            _serviceClient = Nothing
        End If
    End Sub

    Public Overrides Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE
        Return modDataManagerEnums.DATAMANAGER_TYPE.PROTEGE
    End Function

    Public Overrides Function GetSettings() As Hashtable
        Return m_htSettings
    End Function

    ''' <summary>
    ''' Checks that the server answers and the logon works by calling GetVersion. On success it logs
    ''' the version; on failure it logs the error code, its text and the error XML. Every update
    ''' entry point calls it first and skips all downloads when it returns False. Exceptions are
    ''' logged and also give False.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False
        Dim sVersion As String = ""
        Dim lErrorCode As Long = -1
        Dim sErrorXML As String = ""


        Dim lg As Logon = CreateLogon()


        Try
            bRet = ServiceInstance().GetVersion(lg, sVersion, lErrorCode, sErrorXML)

            If bRet Then
                RaiseLoggedEvent("Protege Version:  " & sVersion, LOG_TYPE.INFORMATION)
            Else
                ' The code starts at -1, so any other value means the service supplied one and its
                ' text is appended to the error XML.
                If lErrorCode <> -1 Then
                    sErrorXML = sErrorXML & vbNewLine & "Error Text= " & GetErrorTextFromCode(lErrorCode)
                End If
                RaiseLoggedEvent("Failed to log on.  Error Code: " & lErrorCode & vbNewLine & "Error XML: " & sErrorXML, LOG_TYPE.ERROR)
            End If

        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Error Gettings Status: " & ex.Message, LOG_TYPE.ERROR)
        End Try


        Return bRet
    End Function

    ''' <summary>
    ''' Copies settings into fields after the base stores the hashtable in m_htSettings. Absent keys
    ''' leave RemoteAddress, UseHttps, UserName, Password, EncryptPassword, SiteID, RecordGroupID,
    ''' CredentialTypeIDs, DebugPrintXML, user_modified_at and ReportIDs at their current values.
    ''' Port, path, EscapeSpecialChars and last_event fall back to defaults instead.
    ''' </summary>
    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As cDb)
        MyBase.SetSettings(ht, dbConn)

        ' Closed before the new values are read, so the next service call builds a client against
        ' the endpoint read below.
        CloseServiceClient()

        If m_htSettings.ContainsKey("RemoteAddress") Then
            m_sRemoteAddress = m_htSettings("RemoteAddress")
        End If

        If m_htSettings.ContainsKey("Port") Then
            m_sPort = m_htSettings("Port")
        Else
            m_sPort = "8030"
        End If

        If m_htSettings.ContainsKey("path") Then
            m_sPath = m_htSettings("path")
        Else
            m_sPath = "SecurityExpertSOAPService"
        End If

        If m_htSettings.ContainsKey("UseHttps") Then
            m_bUseHttps = CBool(m_htSettings("UseHttps"))
        End If

        If m_htSettings.ContainsKey("UserName") Then
            m_sUsername = m_htSettings("UserName")
        End If

        If m_htSettings.ContainsKey("Password") Then
            m_sPassword = m_htSettings("Password")
        End If

        If m_htSettings.ContainsKey("EncryptPassword") Then
            m_bEncrypt = CBool(m_htSettings("EncryptPassword"))
        End If

        ' SiteID is a comma-separated list, and entries that fail to parse or are not positive are
        ' skipped. For "1, 2,x,0" the list becomes 1 and 2, because Int32.TryParse accepts
        ' surrounding spaces.
        If m_htSettings.ContainsKey("SiteID") Then
            m_lSiteIDs.Clear()
            Dim sSplit() As String = m_htSettings("SiteID").ToString().Split(","c)

            Dim iTemp As Integer = -1
            For Each s As String In sSplit
                iTemp = -1
                Int32.TryParse(s, iTemp)
                If iTemp > 0 Then
                    m_lSiteIDs.Add(iTemp)
                End If
            Next
        End If

        If m_htSettings.ContainsKey("RecordGroupID") Then
            ' TryParse writes 0 into the field when it fails, so the field is reset to -1
            ' explicitly to mean no record-group filter.
            If Not Int32.TryParse(CStr(m_htSettings("RecordGroupID")), m_iRecordGroupID) Then
                m_iRecordGroupID = -1
            End If
        End If

        If m_htSettings.ContainsKey("CredentialTypeIDs") Then
            Dim sCred As String = CStr(m_htSettings("CredentialTypeIDs"))
            m_lsCredentialTypeIDs = sCred.Split(","c).ToList
        End If

        If m_htSettings.ContainsKey("DebugPrintXML") Then
            m_bDebugPrintXML = CBool(m_htSettings("DebugPrintXML"))
        End If

        ' Restores the newest user modification time from an earlier run so partial syncs continue
        ' from it. CDate throws on an unparsable value, and that exception leaves SetSettings.
        If m_htSettings.ContainsKey("user_modified_at") Then
            m_dtUserModifiedAt = CDate(m_htSettings("user_modified_at"))
        End If

        If m_htSettings.ContainsKey("EscapeSpecialChars") Then
            m_bEscapeSpecialChars = CBool(m_htSettings("EscapeSpecialChars"))
        Else
            m_bEscapeSpecialChars = True
        End If

        ' Restores the event cursor saved through the last_event state change. When the key is
        ' absent, event downloads start from 0.
        If m_htSettings.ContainsKey("last_event") Then
            m_iLastEventRecord = CInt(m_htSettings("last_event"))
        Else
            m_iLastEventRecord = 0
        End If

        ' ReportIDs entries look like "30:5", and both parts must parse to positive numbers. So
        ' "30:5,60:7,10" yields the pairs (30,5) and (60,7) and drops the entry without a colon.
        If m_htSettings.ContainsKey("ReportIDs") Then
            m_lReportIDs.Clear()
            Dim sSplit() As String = m_htSettings("ReportIDs").ToString().Split(","c)

            Dim iTimeout As Integer = -1
            Dim iReportID As Integer = -1
            For Each s As String In sSplit
                iTimeout = -1
                iReportID = -1
                If s.Contains(":") Then
                    Int32.TryParse(s.Split(":"c)(0), iTimeout)
                    Int32.TryParse(s.Split(":"c)(1), iReportID)
                    If iTimeout > 0 AndAlso iReportID > 0 Then
                        Dim reportGroup As KeyValuePair(Of Integer, Integer) = New KeyValuePair(Of Integer, Integer)(iTimeout, iReportID)
                        m_lReportIDs.Add(reportGroup)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Opens the setup dialog on m_htSettings and the global database connection, and returns the
    ''' dialog's result unchanged.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As DialogResult
        Dim frm As New frmProtegeDataManager
        Return frm.ShowProtegeDataSetup(m_htSettings, g_dbConn)
    End Function
    ''' <summary>
    ''' When occupancy pulling is enabled, pulls new events and maps them into users_last_zone rows.
    ''' It shares the event cursor m_iLastEventRecord with UpdateActivities. It returns True on
    ''' every path; failures are only logged.
    ''' </summary>
    Public Overrides Function UpdateOccupancy(sender As Object) As Boolean
        RaiseLoggedEvent("Occupancy Update Begin: " & Now.ToLongTimeString, LOG_TYPE.INFORMATION)
        Dim sErrorXML As String = ""
        If m_bPullOccupancy Then
            Dim bStatusOK As Boolean = GetStatus(sErrorXML)
            Dim logon As Logon = CreateLogon()
            If bStatusOK Then
                ' No plain mapper and no delete handler are passed. MapUserLastZone needs a
                ' database connection, and event tables never run deletion detection in
                ' UpdateGenericTable.
                UpdateGenericTable(logon, AddressOf GetEvents, "users_last_zone", Nothing, AddressOf MapUserLastZone, AddressOf RaiseUsersLastZoneUpdated, Nothing, False)
            End If
        End If

        RaiseLoggedEvent("Occupancy Update Finish: " & Now.ToLongTimeString, LOG_TYPE.INFORMATION)
        Return True
    End Function

    ''' <summary>
    ''' Same flow as UpdateOccupancy, gated by m_bActivitiesFromDM, mapping events into
    ''' badge_activities rows through MapBadgeActivities. It returns True on every path.
    ''' </summary>
    Public Overrides Function UpdateActivities(sender As Object) As Boolean
        RaiseLoggedEvent("Activity Update Begin: " & Now.ToLongTimeString, LOG_TYPE.INFORMATION)

        Dim sErrorXML As String = ""


        If m_bActivitiesFromDM Then
            Dim bStatusOK As Boolean = GetStatus(sErrorXML)
            Dim logon As Logon = CreateLogon()
            If bStatusOK Then
                UpdateGenericTable(logon, AddressOf GetEvents, "badge_activities", Nothing, AddressOf MapBadgeActivities, AddressOf RaiseActivitiesAdded, Nothing, False)
            End If
        End If

        RaiseLoggedEvent("Activity Update Finish: " & Now.ToLongTimeString, LOG_TYPE.INFORMATION)
        Return True
    End Function

    ''' <summary>
    ''' Runs the table syncs in dependency order and returns False if the status check or any step
    ''' fails; later steps still run after a failed one. Order matters: doors look up zones,
    ''' access-level readers look up doors, readers and timezones, and user group links look up
    ''' groups, all by local external ID. Partial mode changes only how users are fetched and which
    ''' user, badge, group-link and picture removals run.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
        Dim sErrorXML As String = ""
        Dim bStatusOK As Boolean = True
        RaiseLoggedEvent("Partial Table Update Begin: " & Now.ToLongTimeString, LOG_TYPE.INFORMATION)

        bStatusOK = GetStatus(sErrorXML)

        Dim logon As Logon = CreateLogon()

        If bStatusOK Then

            If Not UpdateTimezonesAndIntervals(logon, True) Then
                bStatusOK = False
            End If

            If Not UpdateGenericTable(logon, AddressOf GetZones, "zones", AddressOf MapZones, Nothing,
                                      AddressOf RaiseZonesUpdated, AddressOf RaiseZonesRemoved, True) Then
                bStatusOK = False
            End If

            If Not UpdateDoorsAndReaders(logon, True) Then
                bStatusOK = False
            End If

            If Not UpdateGroupsAndGroupsReaders(logon, True) Then
                bStatusOK = False
            End If

            If Not UpdateUsersBadgesGroupsUsersPictures(logon, True) Then
                bStatusOK = False
            End If

        End If


        RaiseLoggedEvent("Partial Table Update Finish: " & Now.ToLongTimeString, LOG_TYPE.INFORMATION)
        Return bStatusOK
    End Function

    ''' <summary>
    ''' Full sync, with the same order and error handling as UpdatePartialTables. With bPartial
    ''' False, users are listed page by page instead of searched by modification time, and removal
    ''' checks run for users, badges, group links and pictures.
    ''' </summary>
    Public Overrides Function UpdateTables(sender As Object) As Boolean
        Dim sErrorXML As String = ""
        Dim bStatusOK As Boolean = False
        RaiseLoggedEvent("Full Table Update Begin: " & Now.ToLongTimeString, LOG_TYPE.INFORMATION)

        bStatusOK = GetStatus(sErrorXML)
        Dim logon As Logon = CreateLogon()

        If bStatusOK Then
            If Not UpdateTimezonesAndIntervals(logon, False) Then
                bStatusOK = False
            End If

            If Not UpdateGenericTable(logon, AddressOf GetZones, "zones", AddressOf MapZones, Nothing, AddressOf RaiseZonesUpdated, AddressOf RaiseZonesRemoved, False) Then
                bStatusOK = False
            End If

            If Not UpdateDoorsAndReaders(logon, False) Then
                bStatusOK = False
            End If

            If Not UpdateGroupsAndGroupsReaders(logon, False) Then
                bStatusOK = False
            End If

            If Not UpdateUsersBadgesGroupsUsersPictures(logon, False) Then
                bStatusOK = False
            End If
        End If


        RaiseLoggedEvent("Full Table Update Finish: " & Now.ToLongTimeString, LOG_TYPE.INFORMATION)
        Return bStatusOK
    End Function

    ''' <summary>
    ''' Builds the logon from the stored settings, using the same logic as the public overload
    ''' below.
    ''' </summary>
    Private Function CreateLogon() As Logon
        Dim lg As New Logon
        lg.UserName = m_sUsername
        If m_bEncrypt Then
            Dim md5 As Byte()
            md5 = cMD5Crypt.RunMd5HashAsByteArray(New System.Text.UnicodeEncoding().GetBytes(m_sPassword))
            lg.Password = Convert.ToBase64String(md5)
            lg.LogonType = 1
        Else
            lg.Password = m_sPassword
            lg.LogonType = 0
        End If

        Return lg
    End Function

    ''' <summary>
    ''' With bEncrypt, the password's UTF-16 bytes (UnicodeEncoding) are hashed with
    ''' cMD5Crypt.RunMd5HashAsByteArray and sent as Base64 with LogonType 1. Otherwise the plain
    ''' password goes with LogonType 0. The byte encoding matters: a different byte form of the same
    ''' password gives a different hash.
    ''' </summary>
    Public Function CreateLogon(sUsername As String, sPassword As String, bEncrypt As Boolean) As Logon
        Dim lg As New Logon
        lg.UserName = sUsername
        If bEncrypt Then
            Dim md5 As Byte()
            md5 = cMD5Crypt.RunMd5HashAsByteArray(New System.Text.UnicodeEncoding().GetBytes(sPassword))
            lg.Password = Convert.ToBase64String(md5)
            lg.LogonType = 1
        Else
            lg.Password = sPassword
            lg.LogonType = 0
        End If

        Return lg
    End Function

    ''' <summary>
    ''' Partial download. For each configured site it searches for records changed since
    ''' dtLastModification, fetches each found record's XML with GetRecord and stores it keyed by
    ''' server record ID. A failed fetch is retried once after 50 ms. A failed search, a record that
    ''' fails twice, or an exception set bRet False but keep the records already fetched. Unlike
    ''' GetDataFromProtege, no SiteID element is added to the XML.
    ''' </summary>
    Private Function FindDataFromProtege(logon As Logon, TableID As TABLEIDS, sTableName As String, ByRef bMoreData As Boolean, dtLastModification As DateTime, ByRef bRet As Boolean) As Hashtable
        Dim htData As Hashtable = Nothing

        Dim lErr As Long = -1
        Dim sErrorXML As String = ""

        htData = New Hashtable

        For Each iSiteID In m_lSiteIDs
            Dim deviceNames As DeviceNames = Nothing
            ' bMoreData is overwritten by each site's search, so after the loop it holds the
            ' answer of the last site searched.
            deviceNames = FindRecordsFromProtege(logon, TableID, sTableName, bMoreData, dtLastModification, iSiteID, bRet)
            If Not deviceNames Is Nothing Then
                If deviceNames.RecordData.Length > 0 Then
                    Try
                        Dim iNum As Integer = 0
                        For Each device As DeviceName In deviceNames.RecordData
                            Dim bRecordStatus As Boolean = False

                            ' Progress is logged every 100 records, at 0, 100, 200 and so on.
                            If iNum Mod 100 = 0 Then
                                RaiseLoggedEvent("Pulled " & iNum & "/" & deviceNames.RecordData.Length & " " & TableID.ToString, LOG_TYPE.INFORMATION)
                            End If
                            iNum = iNum + 1


                            Dim sRecord As String = ""


                            ' One service call per record, made against the site the record was
                            ' found under.
                            bRecordStatus = ServiceInstance().GetRecord(logon, TableID, iSiteID, device.ID, sRecord, lErr, sErrorXML)
                            If bRecordStatus Then
                                Dim xEl As XElement = XElement.Parse(sRecord)
                                If Not xEl Is Nothing Then
                                    ' Keyed by the server record ID, so a record found under two
                                    ' sites keeps the XML from the later site.
                                    htData(device.ID) = xEl
                                    If m_bDebugPrintXML Then
                                        RaiseLoggedEvent("Full XML DOWNLOAD: " & vbNewLine & sRecord, LOG_TYPE.ERROR)
                                    End If
                                End If
                            Else
                                'Try again, sometimes deleted events have failed in the past
                                Threading.Thread.Sleep(50)
                                ' The first failure is logged at DEBUG level and only a second
                                ' failure at ERROR, so a miss that succeeds on retry stays out of
                                ' error logs.
                                RaiseLoggedEvent("Attempt 1, trying again: Failed to find record. Table- " & sTableName & ". External ID- " & device.ID &
                                                 vbNewLine & "Error- " & sErrorXML & ". Error Code text- " & GetErrorTextFromCode(lErr), LOG_TYPE.DEBUG)
                                bRecordStatus = ServiceInstance().GetRecord(logon, TableID, iSiteID, device.ID, sRecord, lErr, sErrorXML)
                                If bRecordStatus Then
                                    Dim xEl As XElement = XElement.Parse(sRecord)
                                    If Not xEl Is Nothing Then
                                        htData(device.ID) = xEl
                                        If m_bDebugPrintXML Then
                                            RaiseLoggedEvent("Full XML DOWNLOAD: " & vbNewLine & sRecord, LOG_TYPE.ERROR)
                                        End If
                                    End If
                                Else
                                    'Failed for a second time
                                    RaiseLoggedEvent("Failed to find record after 2 attempts. Table- " & sTableName & ". External ID- " & device.ID &
                                                     vbNewLine & "Error- " & sErrorXML & ". Error Code text- " & GetErrorTextFromCode(lErr), LOG_TYPE.ERROR)
                                End If
                                'End if did not return a record the second try  
                            End If

                            ' bRecordStatus holds the outcome of the last attempt, so a record
                            ' that succeeded on retry does not fail the batch.
                            If Not bRecordStatus Then
                                bRet = False
                            End If

                        Next
                    Catch ex As Exception
                        bRet = False
                        RaiseLoggedEvent("Error Gettings Status: " & ex.Message, LOG_TYPE.ERROR)
                    End Try
                End If
            Else
                bRet = False
            End If
        Next

        Return htData
    End Function

    ''' <summary>
    ''' Asks the server for one site's records of a table ordered by LastModified, bounded by
    ''' dtLastModification and the current time, starting at record ID 0. It returns the DeviceNames
    ''' list, which stays the empty instance created here when the call throws; bRet reports
    ''' success.
    ''' </summary>
    Private Function FindRecordsFromProtege(logon As Logon, TableID As TABLEIDS, sTableName As String, ByRef bMoreRows As Boolean,
                                            dtLastModification As DateTime, iSiteID As Integer, ByRef bRet As Boolean) As DeviceNames

        Dim lStartID As Long = 0
        Dim dtBefore As DateTime = dtLastModification
        Dim dtAfter As DateTime = DateTime.Now

        Dim devices As New DeviceNames


        Dim sErrorXML As String = ""
        Dim lErrorCode As Long = -1


        Try
            bRet = ServiceInstance().FindRecords(logon, CInt(TableID), iSiteID, lStartID, 0, False, "LastModified", True, "", -1, -1,
                                                 dtBefore, dtAfter, New Long() {}, bMoreRows, devices, lErrorCode, sErrorXML)

            If bRet Then
                'Success
                ' The server answers bNoMoreRows; the caller searches again only while rows are left.
                bMoreRows = Not bMoreRows
                Dim iTotal As Integer = devices.RecordData.Length

                RaiseLoggedEvent("Downloaded " & iTotal & " " & sTableName, LOG_TYPE.DEBUG)
            Else
                'Fail

                RaiseLoggedEvent("Failed to download " & sTableName & ".  Error Code: " & lErrorCode & vbNewLine & "Error XML: " & sErrorXML & vbNewLine & "Error Code Text= " & GetErrorTextFromCode(lErrorCode), LOG_TYPE.ERROR)
            End If

        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Error Gettings Status: " & ex.Message, LOG_TYPE.ERROR)
        End Try

        Return devices
    End Function

    ''' <summary>
    ''' Lists one page of up to 1000 record IDs for a table. Page numbers start at 1 and map to a
    ''' start offset, so request 3 starts at record 2000, and the total-count flag is requested only
    ''' on the first page. The service's returned flag is read as "no more rows". bMoreData is only
    ''' ever cleared here: when that flag is set, the page is empty, or the call fails.
    ''' </summary>
    Private Function GetDeviceNamesFromProtege(logon As Logon, TableID As TABLEIDS, iSiteOrController As Integer, iRecordGroup As Integer, sTableName As String, ByRef bMoreData As Boolean, iRequestNumber As Integer, ByRef bRet As Boolean) As DeviceNames

        Dim iNumRequests As Long = 1000
        Dim lStart As Long = (iRequestNumber - 1) * iNumRequests
        Dim iSitesOnly As Long = 0

        Dim bGetTotalRecord As Boolean = (lStart = 0)


        Dim deviceNames As DeviceNames = Nothing
        Dim sErrorXML As String = ""
        Dim lErrorCode As Long = -1
        Dim bMoreRows As Boolean = False

        Try
            bRet = ServiceInstance().ListRecords(logon, CInt(TableID), iSiteOrController,
                                              lStart, iNumRequests, iRecordGroup,
                                              iSitesOnly, bGetTotalRecord, bMoreRows,
                                              deviceNames, lErrorCode, sErrorXML)

            If bRet Then
                'Success
                If bMoreRows Or deviceNames.RecordData.Length = 0 Then
                    bMoreData = False
                End If

                Dim iTotal As Integer = deviceNames.RecordData.Length

                RaiseLoggedEvent("Downloaded " & iTotal & " " & sTableName, LOG_TYPE.DEBUG)
            Else
                'Fail

                RaiseLoggedEvent("Failed to download " & sTableName & ".  Error Code: " & lErrorCode & vbNewLine & "Error XML: " & sErrorXML & vbNewLine & "Error Code Text= " & GetErrorTextFromCode(lErrorCode), LOG_TYPE.ERROR)
                bMoreData = False
            End If

        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Error Gettings Status: " & ex.Message, LOG_TYPE.ERROR)
        End Try

        Return deviceNames
    End Function

    ''' <summary>
    ''' Full download of one page for every configured site. It lists IDs with
    ''' GetDeviceNamesFromProtege, fetches each record with GetRecord (retrying once after 100 ms)
    ''' and returns the XML keyed by server record ID. With no sites it returns Nothing and stops
    ''' paging; every Update loop treats Nothing as failure. Because a site's listing can only clear
    ''' bMoreData, paging stops for all sites once any site reaches the end of its list.
    ''' </summary>
    Private Function GetDataFromProtege(logon As Logon, TableID As TABLEIDS, sTableName As String, ByRef bMoreData As Boolean, iRequestCounter As Integer, ByRef bRet As Boolean) As Hashtable
        Dim htData As Hashtable = Nothing

        Dim lErr As Long = -1
        Dim sErrorXML As String = ""
        If m_lSiteIDs.Count < 1 Then
            bMoreData = False
        Else
            htData = New Hashtable

            For Each iSiteID In m_lSiteIDs

                Dim deviceNames As DeviceNames = Nothing
                ' Doors and areas are listed with -1 as the site argument and the site ID in the
                ' record-group argument. Every other table sends the site ID with the configured
                ' record group.
                If TableID = TABLEIDS.DOORS Or TableID = TABLEIDS.AREAS Then
                    deviceNames = GetDeviceNamesFromProtege(logon, TableID, -1, iSiteID, sTableName, bMoreData, iRequestCounter, bRet)
                Else
                    deviceNames = GetDeviceNamesFromProtege(logon, TableID, iSiteID, m_iRecordGroupID, sTableName, bMoreData, iRequestCounter, bRet)
                End If

                If Not deviceNames Is Nothing Then
                    If deviceNames.RecordData.Length > 0 Then
                        Try
                            Dim iNum As Integer = 0
                            For Each device As DeviceName In deviceNames.RecordData
                                Dim bRecordStatus As Boolean = False

                                If iNum Mod 100 = 0 Then
                                    RaiseLoggedEvent("Pulled " & iNum & "/" & deviceNames.RecordData.Length & " " & TableID.ToString, LOG_TYPE.INFORMATION)
                                End If
                                iNum += 1


                                Dim sRecord As String = ""


                                bRecordStatus = ServiceInstance().GetRecord(logon, TableID, iSiteID, device.ID, sRecord, lErr, sErrorXML)
                                If bRecordStatus Then
                                    Dim xEl As XElement = XElement.Parse(sRecord)
                                    If Not xEl Is Nothing Then
                                        ' Value on a missing element gives Nothing, so this covers
                                        ' both a missing and an empty SiteID. The site is added
                                        ' because MapUser, MapReaders and MapDoors copy SiteID
                                        ' into external_data_2, which AddActivity later sends back
                                        ' as the event's SiteID.
                                        If String.IsNullOrEmpty(xEl.Elements("SiteID").Value) Then
                                            xEl.Add(New XElement("SiteID", iSiteID))
                                        End If
                                        htData(device.ID) = xEl
                                        If m_bDebugPrintXML Then
                                            RaiseLoggedEvent("Full XML DOWNLOAD: " & vbNewLine & sRecord, LOG_TYPE.ERROR)
                                        End If
                                    End If
                                Else
                                    'Try again, sometimes deleted events have failed in the past
                                    Threading.Thread.Sleep(100)
                                    RaiseLoggedEvent("Attempt 1, trying again: Failed to get record. Table- " & sTableName & ". External ID- " & device.ID &
                                                 vbNewLine & "Error- " & sErrorXML & ". Error Code text- " & GetErrorTextFromCode(lErr), LOG_TYPE.DEBUG)
                                    bRecordStatus = ServiceInstance().GetRecord(logon, TableID, iSiteID, device.ID, sRecord, lErr, sErrorXML)
                                    If bRecordStatus Then
                                        Dim xEl As XElement = XElement.Parse(sRecord)
                                        If Not xEl Is Nothing Then
                                            If String.IsNullOrEmpty(xEl.Elements("SiteID").Value) Then
                                                xEl.Add(New XElement("SiteID", iSiteID))
                                            End If
                                            htData(device.ID) = xEl
                                            If m_bDebugPrintXML Then
                                                RaiseLoggedEvent("Full XML DOWNLOAD: " & vbNewLine & sRecord, LOG_TYPE.ERROR)
                                            End If
                                        End If
                                    Else
                                        'Failed for a second time
                                        RaiseLoggedEvent("Failed to get record after 2 attempts. Table- " & sTableName & ". External ID- " & device.ID &
                                                         vbNewLine & "Error- " & sErrorXML & ". Error Code text- " & GetErrorTextFromCode(lErr), LOG_TYPE.ERROR)
                                    End If
                                    'End if did not return a record the second try  
                                End If

                                If Not bRecordStatus Then
                                    bRet = False
                                End If

                            Next
                        Catch ex As Exception
                            bRet = False
                            RaiseLoggedEvent("Error Gettings Status: " & ex.Message, LOG_TYPE.ERROR)
                        End Try
                    End If
                Else
                    bRet = False
                End If
            Next
        End If

        Return htData
    End Function

    ''' <summary>
    ''' Downloads one image by ID with GetImageData, passing 1 as its second argument. When the call
    ''' fails or throws, it returns the new, empty CImageData created here, so callers check Bytes
    ''' rather than Nothing; MapPictures does that.
    ''' </summary>
    Private Function GetUserPicture(logon As Logon, ImageID As Integer) As CImageData
        Dim lErr As Long = -1
        Dim imageRet As New CImageData


        Try

            Dim bRet As Boolean = ServiceInstance().GetImageData(logon, 1, ImageID, imageRet, lErr)

            If bRet Then
                'Success

                RaiseLoggedEvent("Downloaded picture", LOG_TYPE.DEBUG)
            Else
                'Fail

                RaiseLoggedEvent("Failed to download picture.  Error Code: " & lErr, LOG_TYPE.ERROR)
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Error Gettings Status: " & ex.Message, LOG_TYPE.ERROR)
        End Try

        Return imageRet
    End Function

    ''' <summary>
    ''' Schedules come from a single request for page 1, so at most the first 1000 listed per site
    ''' are read, and bPartial is not used.
    ''' </summary>
    Private Function GetTimezones(logon As Logon, bPartial As Boolean, ByRef bMoreData As Boolean, ByRef bRet As Boolean) As Hashtable
        Return GetDataFromProtege(logon, TABLEIDS.SCHEDULES, "Schedules", bMoreData, 1, bRet)
    End Function

    ''' <summary>
    ''' These table wrappers fix the table ID and display name so they fit GetDataDelegate or the
    ''' loops that call them. bPartial, and the door modification time in GetDoors, are accepted for
    ''' the signature and not forwarded.
    ''' </summary>
    Private Function GetGroups(logon As Logon, bPartial As Boolean, ByRef bMoreData As Boolean, iRequestCounter As Integer, ByRef bRet As Boolean) As Hashtable
        Return GetDataFromProtege(logon, TABLEIDS.ACCESS_LEVELS, "Access Levels", bMoreData, iRequestCounter, bRet)
    End Function

    Private Function GetZones(logon As Logon, bPartial As Boolean, ByRef bMoreData As Boolean, iRequestCounter As Integer, ByRef bRet As Boolean) As Hashtable
        Return GetDataFromProtege(logon, TABLEIDS.AREAS, "Areas", bMoreData, iRequestCounter, bRet)
    End Function

    Private Function GetZonesGroups(logon As Logon, bPartial As Boolean, ByRef bMoreData As Boolean, iRequestCounter As Integer, ByRef bRet As Boolean) As Hashtable
        Return GetDataFromProtege(logon, TABLEIDS.AREA_GROUPS, "Area Groups", bMoreData, iRequestCounter, bRet)
    End Function

    Private Function GetDoors(logon As Logon, bPartial As Boolean, ByRef bMoreData As Boolean, iRequestCounter As Integer, dtLastDoorModification As DateTime, ByRef bRet As Boolean) As Hashtable
        Return GetDataFromProtege(logon, TABLEIDS.DOORS, "Doors", bMoreData, iRequestCounter, bRet)
    End Function

    Private Function getDoorGroups(logon As Logon, bPartial As Boolean, ByRef bMoreData As Boolean, iRequestCounter As Integer, ByRef bRet As Boolean) As Hashtable
        Return GetDataFromProtege(logon, TABLEIDS.DOOR_GROUPS, "Door Groups", bMoreData, iRequestCounter, bRet)
    End Function

    ''' <summary>
    ''' Users are the only table whose partial mode differs. A partial sync searches by modification
    ''' time through FindDataFromProtege and ignores the page counter; a full sync lists pages
    ''' through GetDataFromProtege.
    ''' </summary>
    Private Function GetUsers(logon As Logon, bPartial As Boolean, ByRef bMoreData As Boolean, iRequestCounter As Integer, dtLastUserModification As DateTime, ByRef bRet As Boolean) As Hashtable
        Dim hashData As Hashtable = Nothing
        If bPartial Then
            hashData = FindDataFromProtege(logon, TABLEIDS.USERS, "Users", bMoreData, dtLastUserModification, bRet)
        Else
            hashData = GetDataFromProtege(logon, TABLEIDS.USERS, "Users", bMoreData, iRequestCounter, bRet)
        End If

        Return hashData
    End Function

    ''' <summary>
    ''' Reads the user's ImageID and downloads the image when the ID is at least 0 and below
    ''' Int32.MaxValue. It returns Nothing when the XML is missing or the ID is out of that range.
    ''' </summary>
    Private Function GetPictures(logon As Logon, xEl As XElement) As CImageData
        Dim imageData As CImageData = Nothing
        If Not xEl Is Nothing Then
            Dim iImageID As Integer = xEl.Descendants("ImageID").Value

            Dim iID As Integer = iImageID

            If iID >= 0 And iID < Int32.MaxValue Then
                imageData = GetUserPicture(logon, iID)
            End If
        End If

        Return imageData
    End Function

    ''' <summary>
    ''' Lists sites in one request of up to 1000 records. On failure sErr receives the error code,
    ''' its text and the error XML; the DeviceNames returned is whatever the call left in the
    ''' instance created here.
    ''' </summary>
    Public Function GetSites(logon As Logon, ByRef sErr As String) As DeviceNames

        Dim lSiteID As Long = 0
        Dim lStartID As Long = 0
        Dim iNumRequests As Long = 1000
        Dim iSitesOnly As Long = 0
        Dim lRecordsGroupID As Long = 0
        Dim bGetTotalRecord As Boolean = False
        Dim bMoreRows As Boolean = False

        Dim deviceNames As New DeviceNames


        Dim sErrorXML As String = ""
        Dim lErrorCode As Long = -1


        Try

            Dim bRet As Boolean = ServiceInstance().ListRecords(logon, TABLEIDS.SITES, lSiteID,
                                              lStartID, iNumRequests, iSitesOnly,
                                              lRecordsGroupID, bGetTotalRecord, bMoreRows,
                                              deviceNames, lErrorCode, sErrorXML)

            If bRet Then
                'Success
                Dim iTotal As Integer = deviceNames.RecordData.Length


                RaiseLoggedEvent("Downloaded " & iTotal & " Users", LOG_TYPE.DEBUG)
            Else
                'Fail
                If lErrorCode <> -1 Then
                    sErrorXML = sErrorXML & vbNewLine & "Error Text= " & GetErrorTextFromCode(lErrorCode)
                End If
                sErr = "Failed to download users.  Error Code: " & lErrorCode & vbNewLine & "Error XML: " & sErrorXML
                RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
            End If

        Catch ex As Exception
            sErr = "Failed to download users.  Error Code: " & lErrorCode & vbNewLine & "Error XML: " & sErrorXML
            RaiseLoggedEvent("Error Gettings Status: " & ex.Message, LOG_TYPE.ERROR)
        End Try

        Return deviceNames
    End Function

    ''' <summary>
    ''' Lists record groups in one request of up to 1000, passing 1 as the site argument. Unlike
    ''' GetSites, the result starts as Nothing, so it can be Nothing after the call throws.
    ''' </summary>
    Public Function GetRecordGroups(logon As Logon, ByRef sErr As String) As DeviceNames

        Dim lRecordGroupTable As Long = 1
        Dim lStartID As Long = 0
        Dim iNumRequests As Long = 1000
        Dim iSitesOnly As Long = 0
        Dim lRecordsGroupID As Long = 0
        Dim bGetTotalRecord As Boolean = False
        Dim bMoreRows As Boolean = False

        Dim deviceNames As DeviceNames = Nothing


        Dim sErrorXML As String = ""
        Dim lErrorCode As Long = -1


        Try

            Dim bRet As Boolean = ServiceInstance().ListRecords(logon, TABLEIDS.RECORD_GROUPS, lRecordGroupTable,
                                              lStartID, iNumRequests, iSitesOnly,
                                              lRecordsGroupID, bGetTotalRecord, bMoreRows,
                                              deviceNames, lErrorCode, sErrorXML)

            If bRet Then
                'Success
                Dim iTotal As Integer = deviceNames.RecordData.Length


                RaiseLoggedEvent("Downloaded " & iTotal & " Record Groups", LOG_TYPE.DEBUG)
            Else
                'Fail
                If lErrorCode <> -1 Then
                    sErrorXML = sErrorXML & vbNewLine & "Error Text= " & GetErrorTextFromCode(lErrorCode)
                End If
                sErr = "Failed to download users.  Error Code: " & lErrorCode & vbNewLine & "Error XML: " & sErrorXML
                RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
            End If

        Catch ex As Exception
            sErr = "Error Gettings Status: " & ex.Message
            RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
        End Try

        Return deviceNames
    End Function

    ''' <summary>
    ''' Same request shape as GetRecordGroups, against the CREDENTIAL_TYPES table. The result can
    ''' likewise be Nothing when the call throws.
    ''' </summary>
    Public Function GetCredentialTypes(logon As Logon, ByRef sErr As String) As DeviceNames

        Dim lRecordGroupTable As Long = 1
        Dim lStartID As Long = 0
        Dim iNumRequests As Long = 1000
        Dim iSitesOnly As Long = 0
        Dim lRecordsGroupID As Long = 0
        Dim bGetTotalRecord As Boolean = False
        Dim bMoreRows As Boolean = False

        Dim deviceNames As DeviceNames = Nothing


        Dim sErrorXML As String = ""
        Dim lErrorCode As Long = -1


        Try

            Dim bRet As Boolean = ServiceInstance().ListRecords(logon, TABLEIDS.CREDENTIAL_TYPES, lRecordGroupTable,
                                              lStartID, iNumRequests, iSitesOnly,
                                              lRecordsGroupID, bGetTotalRecord, bMoreRows,
                                              deviceNames, lErrorCode, sErrorXML)

            If bRet Then
                'Success
                Dim iTotal As Integer = deviceNames.RecordData.Length


                RaiseLoggedEvent("Downloaded " & iTotal & " Record Groups", LOG_TYPE.DEBUG)
            Else
                'Fail
                If lErrorCode <> -1 Then
                    sErrorXML = sErrorXML & vbNewLine & "Error Text= " & GetErrorTextFromCode(lErrorCode)
                End If
                sErr = "Failed to download users.  Error Code: " & lErrorCode & vbNewLine & "Error XML: " & sErrorXML
                RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
            End If

        Catch ex As Exception
            sErr = "Error Gettings Status: " & ex.Message
            RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
        End Try

        Return deviceNames
    End Function

    ''' <summary>
    ''' Fetches latest events once per ReportIDs pair, up to 200 per call, passing the event cursor
    ''' carried in iRequestCounter, and returns them keyed by EventID. bMoreData becomes False only
    ''' when a successful call returns no EventReportData elements, which ends the
    ''' UpdateGenericTable loop. With no report pairs, or no successful call, the result is Nothing,
    ''' and that loop treats Nothing as failure.
    ''' </summary>
    Private Function GetEvents(logon As Logon, bPartial As Boolean, ByRef bMoreData As Boolean, iRequestCounter As Integer, ByRef bRet As Boolean) As Hashtable
        Dim htData As Hashtable = Nothing

        For Each report In m_lReportIDs
            Dim sXMLFilter As String = ""
            Dim lRecordGroupTable As Long = 1
            Dim iRequestTimeout As Integer = 0
            Dim iNumRecords As Long = 200
            Dim iLastEventID As Long = 0 'Not used - handled within the class
            Dim sLastEventID As String = ""
            Dim sEventDataXML As String = ""
            Dim sErrorXML As String = ""
            Dim lTotalRecords As Long = -1
            Dim lNumRecords As Long = -1
            Dim lStartRecordID As Long = -1
            Dim lError As Long = -1

            Try
                lRecordGroupTable = report.Value
                iRequestTimeout = report.Key
                bRet = ServiceInstance().GetLatestEvents(logon, sXMLFilter, lRecordGroupTable, iRequestTimeout, iNumRecords, iRequestCounter, iLastEventID, sLastEventID, sEventDataXML, sErrorXML, lTotalRecords, lNumRecords, lStartRecordID, lError)
                If Not bRet Then
                    RaiseLoggedEvent("Failed to get Latest Events with Error Code: " & lError & ". Report ID: " & iRequestTimeout, LOG_TYPE.ERROR)
                Else
                    htData = New Hashtable

                    'Load the XML into a XDocument
                    Dim events As List(Of XElement) = XDocument.Parse(sEventDataXML) _
                        .Descendants("EventReportData") _
                        .ToList()

                    ' An empty answer means the cursor has caught up with the server's events.
                    If events.Count > 0 Then
                        For Each Element As XElement In events
                            Dim sEventID As String = Element.Elements("EventID").Value
                            htData(sEventID) = Element
                        Next
                    Else
                        bMoreData = False
                    End If
                End If
            Catch ex As Exception
                RaiseLoggedEvent("Failed to get Latest Events: " & ex.Message, LOG_TYPE.ERROR)
            End Try

        Next

        Return htData
    End Function

    ''' <summary>
    ''' Lists reports in one request of up to 1000, passing 1 as the site argument and 0 as the
    ''' start. The result can be Nothing when the call throws.
    ''' </summary>
    Public Function GetReports(logon As Logon, ByRef sErr As String) As DeviceNames

        Dim lRecordGroupTable As Long = 0
        Dim iNumRequests As Long = 1000
        Dim iSitesOnly As Long = 0
        Dim bGetTotalRecord As Boolean = False
        Dim bMoreRows As Boolean = False

        Dim deviceNames As DeviceNames = Nothing


        Dim sErrorXML As String = ""
        Dim lErrorCode As Long = -1


        Try

            Dim bRet As Boolean = ServiceInstance().ListRecords(logon, TABLEIDS.REPORTS, 1,
                                              lRecordGroupTable, iNumRequests, 0,
                                              iSitesOnly, bGetTotalRecord, bMoreRows,
                                              deviceNames, lErrorCode, sErrorXML)

            If bRet Then
                'Success
                Dim iTotal As Integer = deviceNames.RecordData.Length


                RaiseLoggedEvent("Downloaded " & iTotal & " Record Groups", LOG_TYPE.DEBUG)
            Else
                'Fail
                If lErrorCode <> -1 Then
                    sErrorXML = sErrorXML & vbNewLine & "Error Text= " & GetErrorTextFromCode(lErrorCode)
                End If
                sErr = "Failed to download users.  Error Code: " & lErrorCode & vbNewLine & "Error XML: " & sErrorXML
                RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
            End If

        Catch ex As Exception
            sErr = "Error Gettings Status: " & ex.Message
            RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
        End Try

        Return deviceNames
    End Function

    ''' <summary>
    ''' Maps a schedule to a timezone with the schedule name and the server record ID as
    ''' external_id. Its intervals are mapped separately, once the timezone exists locally.
    ''' </summary>
    Private Function MapTimezones(xEl As XElement, iID As Integer) As BaseData
        Dim tz As TimezoneData = Nothing
        If Not xEl Is Nothing Then
            tz = New TimezoneData()

            tz.name = xEl.Descendants("Name").Value
            tz.external_id = iID
        End If

        Return tz
    End Function

    ''' <summary>
    ''' A schedule carries eight interval slots. Slot 0 uses bare element names (Sunday, StartTime,
    ''' and so on), and slots 1 to 7 append the digit (Sunday3, StartTime3). A slot becomes an
    ''' interval only when at least one weekday flag is true. Its external ID joins the local
    ''' timezone ID and the slot, so timezone 42 slot 3 gives "42_3". An unparsable time leaves
    ''' DateTime's default value. The function returns Nothing when no slot is active.
    ''' </summary>
    Private Function MapTimezoneIntervals(xEl As XElement, iTimezoneIntervals As Integer, conn As Common.DbConnection) As List(Of BaseData)


        'Timezone Intervals (XElement - Array 0-7)
        Dim lTzi As List(Of BaseData) = Nothing
        If Not xEl Is Nothing Then
            For iDayIndex As Integer = 0 To 7
                Dim sExt As String = ""
                If iDayIndex > 0 Then
                    sExt = iDayIndex
                End If

                Dim bSunday As Boolean = xEl.Descendants("Sunday" & sExt).Value
                Dim bMonday As Boolean = xEl.Descendants("Monday" & sExt).Value
                Dim bTuesday As Boolean = xEl.Descendants("Tuesday" & sExt).Value
                Dim bWednesday As Boolean = xEl.Descendants("Wednesday" & sExt).Value
                Dim bThursday As Boolean = xEl.Descendants("Thursday" & sExt).Value
                Dim bFriday As Boolean = xEl.Descendants("Friday" & sExt).Value
                Dim bSaturday As Boolean = xEl.Descendants("Saturday" & sExt).Value
                If bSunday Or bMonday Or bTuesday Or bWednesday Or bThursday Or bFriday Or bSaturday Then

                    If lTzi Is Nothing Then
                        lTzi = New List(Of BaseData)
                    End If
                    Dim tzi As New TimezoneIntervalData


                    tzi.external_id = iTimezoneIntervals & "_" & iDayIndex
                    tzi.timezone_id = iTimezoneIntervals

                    tzi.sunday = bSunday
                    tzi.monday = bMonday
                    tzi.tuesday = bTuesday
                    tzi.wednesday = bWednesday
                    tzi.thursday = bThursday
                    tzi.friday = bFriday
                    tzi.saturday = bSaturday

                    Dim dtStart As DateTime
                    DateTime.TryParse(xEl.Descendants("StartTime" & sExt).Value, dtStart)
                    Dim dtEnd As DateTime
                    DateTime.TryParse(xEl.Descendants("EndTime" & sExt).Value, dtEnd)

                    tzi.start_time = dtStart
                    tzi.end_time = dtEnd

                    lTzi.Add(tzi)
                End If
            Next
        End If

        Return lTzi
    End Function

    Private Structure DoorGroupDoor
        Dim DoorID As Integer
        Dim ScheduleID As Integer
    End Structure
    ''' <summary>
    ''' Reads a door group's members from its DoorGroupDataData elements as (door server ID,
    ''' schedule server ID) pairs. For a group without members it returns an empty list, not
    ''' Nothing, so UpdateGroupsAndGroupsReaders still records the group in htDoorGroup.
    ''' </summary>
    Private Function MapDoorGroup(xEl As XElement) As List(Of KeyValuePair(Of Integer, Integer))
        Dim lDoorGroupDoors As List(Of KeyValuePair(Of Integer, Integer)) = Nothing

        If Not xEl Is Nothing Then
            lDoorGroupDoors = New List(Of KeyValuePair(Of Integer, Integer))

            Dim explicitDoors As IEnumerable(Of XElement)

            If xEl.Descendants("DoorGroupDataData").Count > 0 Then
                explicitDoors = xEl.Descendants("DoorGroupDataData")

                For Each xElExplicit As XElement In explicitDoors
                    Dim iDoor As Integer = xElExplicit.Descendants("Door").Value
                    Dim iSchedule As Integer = xElExplicit.Descendants("Schedule").Value

                    Dim data As New KeyValuePair(Of Integer, Integer)(iDoor, iSchedule)
                    lDoorGroupDoors.Add(data)
                Next
            End If

        End If

        Return lDoorGroupDoors
    End Function

    ''' <summary>
    ''' Access levels become groups whose external_id is the bare server ID.
    ''' </summary>
    Private Function MapGroups(xEl As XElement, iID As Integer) As BaseData
        'Access Levels (XElement)
        Dim group As GroupData = Nothing
        If Not xEl Is Nothing Then
            group = New GroupData()
            group.name = xEl.Descendants("Name").Value
            group.external_id = iID
        End If

        Return group
    End Function

    ''' <summary>
    ''' Area groups share the groups table, so their external_id gets the AREAS_ prefix: area group
    ''' 7 becomes "AREAS_7" and cannot collide with access level 7.
    ''' </summary>
    Private Function MapGroupsAreas(xEl As XElement, iID As Integer) As BaseData
        'Area Groups (XElement)
        Dim group As GroupData = Nothing
        If Not xEl Is Nothing Then
            group = New GroupData()
            group.name = xEl.Descendants("Name").Value
            group.external_id = "AREAS_" & iID
        End If

        Return group
    End Function

    ''' <summary>
    ''' Values of the AccessDirection element. BOTH produces an entry and an exit reader row, the
    ''' other two produce one row each, and any other value produces none.
    ''' </summary>
    Private Enum DOOR_DIRECTION
        BOTH = 1
        ENTRY_ONLY = 2
        EXIT_ONLY = 3
    End Enum

    ''' <summary>
    ''' Turns one access level into group-reader rows using data already synced locally: readers and
    ''' doors from the database, and door-group membership from htDoorGroup. With IncludeAllDoors,
    ''' every local reader that has an external ID gets a row with external_id
    ''' "&lt;group&gt;_&lt;reader&gt;". Otherwise explicit doors and door groups expand into entry
    ''' and exit reader rows that carry a timezone. It can return Nothing when nothing maps.
    ''' </summary>
    Private Function MapGroupsReaders(xEl As XElement, iGroupID As Integer, conn As Common.DbConnection, htDoorGroup As Hashtable) As List(Of BaseData)
        Dim lrdr As List(Of BaseData) = Nothing

        'Access Levels Classes to XElements, these create a readers 
        If m_bDebugPrintXML Then
            RaiseLoggedEvent("Entered Groups Readers. Group ID- " & iGroupID, LOG_TYPE.ERROR)
            If Not htDoorGroup Is Nothing Then
                RaiseLoggedEvent("Door Group Hash is not nothing.  Count= " & htDoorGroup.Count, LOG_TYPE.ERROR)
            Else
                RaiseLoggedEvent("Door Group Hash is nothing", LOG_TYPE.ERROR)
            End If
        End If


        Dim sErr As String = ""
        If Not xEl Is Nothing Then
            If m_bDebugPrintXML Then
                RaiseLoggedEvent("Groups readers, Element exists", LOG_TYPE.ERROR)
            End If

            'Enumerate XElements Here
            Dim bIncludeAllReaders As Boolean = CBool(xEl.Descendants("IncludeAllDoors").Value)

            If bIncludeAllReaders Then
                If m_bDebugPrintXML Then
                    RaiseLoggedEvent("Groups readers- is all doors", LOG_TYPE.ERROR)
                End If
                ' Include-all grants use every live reader that has an external ID, and these rows
                ' carry no timezone.
                Dim sSQL As String = "SELECT id FROM readers WHERE external_id IS NOT NULL AND deleted_at IS NULL"
                Dim dtData As DataTable = g_dbConn.GetDataTableBySQL(sSQL, conn, Nothing, sErr)
                If Not dtData Is Nothing Then
                    lrdr = New List(Of BaseData)

                    For Each dr As DataRow In dtData.Rows
                        If modGeneral.NullToInteger(dr("id"), -1) > 0 Then
                            Dim gd As New GroupReaderData

                            gd.reader_id = modGeneral.NullToInteger(dr("id"), -1)
                            gd.group_id = iGroupID

                            gd.external_id = iGroupID & "_" & gd.reader_id

                            lrdr.Add(gd)
                        End If
                    Next
                End If
            Else
                If m_bDebugPrintXML Then
                    RaiseLoggedEvent("Groups readers- individual doors", LOG_TYPE.ERROR)
                End If

                'Access Level -> Doors Class (XElement)
                'Access Level -> Doors -> Class

                Dim explicitReaders As IEnumerable(Of XElement) = xEl.Descendants("AccessLevelDoorGroupData")
                ' For explicit doors, only the entries under the first AccessLevelDoorGroupData
                ' element are read.
                If Not explicitReaders Is Nothing AndAlso explicitReaders.Count > 0 AndAlso explicitReaders(0).Descendants("AccessLevelDoorGroupDataData").Count > 0 Then
                    Dim explicitReaderData As IEnumerable(Of XElement) = explicitReaders(0).Descendants("AccessLevelDoorGroupDataData")
                    If Not explicitReaderData Is Nothing AndAlso explicitReaderData.Count > 0 Then
                        If m_bDebugPrintXML Then
                            RaiseLoggedEvent("Groups readers- Found " & explicitReaderData.Count & " doors", LOG_TYPE.ERROR)
                        End If
                        For Each xDoor As XElement In explicitReaderData
                            Dim sDoorID As String = modGeneral.NullToString(xDoor.Descendants("AccessLevelDoor").Value, "")

                            Dim sSQL As String = "SELECT * From doors WHERE external_id = @door AND deleted_at IS NULL"
                            Dim paramsDoor As New List(Of Common.DbParameter)
                            ' Doors are matched on their prefixed server ID, so a door that is not
                            ' yet synced, or is deleted locally, is skipped.
                            paramsDoor.Add(g_dbConn.NewDbParameter("door", DbType.String, GetExternalIDPrefix() & sDoorID))
                            Dim dtData As DataTable = g_dbConn.GetDataTableBySQL(sSQL, paramsDoor, conn, Nothing, sErr)
                            If Not dtData Is Nothing AndAlso dtData.Rows.Count > 0 Then
                                If lrdr Is Nothing Then
                                    lrdr = New List(Of BaseData)
                                End If
                                ' The entry's Schedule becomes a local timezone ID through its
                                ' prefixed external ID. This relies on UpdateTimezonesAndIntervals
                                ' having run earlier in the same sync.
                                Dim iTzID As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & modGeneral.NullToString(xDoor.Descendants("Schedule").Value, ""), "timezones", "external_id", 1, False, conn, Nothing, False)

                                Dim gd As GroupReaderData = Nothing
                                Dim gdOut As GroupReaderData = Nothing

                                Dim sDirection As String = modGeneral.NullToString(xDoor.Descendants("AccessDirection").Value, "")
                                ' CInt of a missing or non-numeric AccessDirection throws. The
                                ' caller's Try then ends the access-level phase as failed.
                                If CInt(sDirection) = DOOR_DIRECTION.BOTH Then
                                    gd = New GroupReaderData
                                    gdOut = New GroupReaderData
                                ElseIf CInt(sDirection) = DOOR_DIRECTION.ENTRY_ONLY Then
                                    gd = New GroupReaderData
                                ElseIf CInt(sDirection) = DOOR_DIRECTION.EXIT_ONLY Then
                                    gdOut = New GroupReaderData
                                End If

                                If gd IsNot Nothing Then
                                    gd.group_id = iGroupID

                                    Dim iInReaderID As Integer = modGeneral.NullToInteger(dtData.Rows(0).Item("external_entry_reader_id"), -1)
                                    gd.reader_id = iInReaderID
                                    gd.timezone_id = iTzID

                                    ' Example: group 12, entry reader 30 and timezone 4 give
                                    ' "12_30_4". The exit row differs only in its reader ID.
                                    gd.external_id = iGroupID & "_" & iInReaderID & "_" & iTzID

                                    lrdr.Add(gd)
                                End If

                                If gdOut IsNot Nothing Then

                                    gdOut.group_id = iGroupID

                                    Dim iOutReaderID As Integer = modGeneral.NullToInteger(dtData.Rows(0).Item("external_exit_reader_id"), -1)
                                    gdOut.reader_id = iOutReaderID
                                    gdOut.timezone_id = iTzID
                                    gdOut.external_id = iGroupID & "_" & iOutReaderID & "_" & iTzID
                                    lrdr.Add(gdOut)
                                End If

                            End If

                        Next
                    End If
                End If


                ' Door-group grants: each AccessLevelDoorGroupGroupDataData entry names a door
                ' group, whose member doors come from the htDoorGroup built earlier in the same
                ' sync. A door group missing from that table is skipped.
                Dim allReaders As IEnumerable(Of XElement) = xEl.Descendants("AccessLevelDoorGroupGroupData")
                If Not allReaders Is Nothing AndAlso allReaders.Count > 0 AndAlso allReaders(0).Descendants("AccessLevelDoorGroupGroupDataData").Count > 0 Then
                    Dim allReaderData As IEnumerable(Of XElement) = allReaders(0).Descendants("AccessLevelDoorGroupGroupDataData")
                    If Not allReaderData Is Nothing AndAlso allReaderData.Count > 0 Then
                        If m_bDebugPrintXML Then
                            RaiseLoggedEvent("Groups readers- Found " & allReaderData.Count & " Access Level Group Doors", LOG_TYPE.ERROR)
                        End If

                        For Each xAccessLevel As XElement In allReaderData
                            Dim iScheduleID As Integer = xAccessLevel.Descendants("Schedule").Value
                            Dim sDoorGroupID As String = modGeneral.NullToString(xAccessLevel.Descendants("AccessLevelDoorGroup").Value, "")
                            Dim iDoorDirection As Integer = xAccessLevel.Descendants("AccessDirection").Value
                            If htDoorGroup.ContainsKey(sDoorGroupID) Then
                                Dim lDoorIDs As List(Of KeyValuePair(Of Integer, Integer)) = CType(htDoorGroup(sDoorGroupID), List(Of KeyValuePair(Of Integer, Integer)))

                                If Not lDoorIDs Is Nothing Then
                                    If m_bDebugPrintXML Then
                                        RaiseLoggedEvent("Groups readers- Found " & lDoorIDs.Count & " Doors In Access Level Doors in Access Level", LOG_TYPE.ERROR)
                                    End If

                                    For Each DoorSchedule As KeyValuePair(Of Integer, Integer) In lDoorIDs
                                        Dim iDoorID As Integer = DoorSchedule.Key
                                        ' Each member door is looked up by prefixed server ID to
                                        ' find its entry and exit reader IDs. A door not found
                                        ' locally adds no rows.
                                        Dim sSQL As String = "SELECT * FROM doors LEFT JOIN readers as rEntry ON rEntry.id = doors.external_entry_reader_id LEFT JOIN readers rExit ON rExit.id = doors.external_exit_reader_id WHERE doors.deleted_at IS NULL AND doors.external_id = '" & GetExternalIDPrefix() & iDoorID & "'"
                                        Dim dtDoor As DataTable = g_dbConn.GetDataTableBySQL(sSQL, conn, Nothing, sErr)
                                        If Not dtDoor Is Nothing AndAlso dtDoor.Rows.Count > 0 Then

                                            Dim groupReaderEntry As GroupReaderData = Nothing
                                            Dim groupReaderExit As GroupReaderData = Nothing

                                            If iDoorDirection = DOOR_DIRECTION.BOTH Then
                                                groupReaderEntry = New GroupReaderData
                                                groupReaderExit = New GroupReaderData
                                            ElseIf iDoorDirection = DOOR_DIRECTION.ENTRY_ONLY Then
                                                groupReaderEntry = New GroupReaderData
                                            ElseIf iDoorDirection = DOOR_DIRECTION.EXIT_ONLY Then
                                                groupReaderExit = New GroupReaderData
                                            End If

                                            If Not groupReaderEntry Is Nothing Then
                                                Dim iReaderEntryID As Integer = modGeneral.NullToInteger(dtDoor.Rows(0).Item("external_entry_reader_id"), -1)

                                                Dim iDoorEntryZoneID As Integer = -1
                                                ' With m_bUseDoorGroupSchedule, the schedule comes
                                                ' from the door-group membership pair
                                                ' (DoorSchedule.Value); otherwise it comes from the
                                                ' access level's Schedule element.
                                                If m_bUseDoorGroupSchedule Then
                                                    iDoorEntryZoneID = modGeneral.NullToInteger(g_dbConn.GetIDFromField(GetExternalIDPrefix() & DoorSchedule.Value, "timezones", "external_id", 1, False, conn, Nothing, False), -1)
                                                Else
                                                    iDoorEntryZoneID = modGeneral.NullToInteger(g_dbConn.GetIDFromField(GetExternalIDPrefix() & iScheduleID, "timezones", "external_id", 1, False, conn, Nothing, False), -1)
                                                End If

                                                groupReaderEntry.group_id = iGroupID
                                                groupReaderEntry.reader_id = iReaderEntryID
                                                ' The external ID puts the door group first: door
                                                ' group 5, group 12, reader 30 and timezone 4 give
                                                ' "5_12_30_4". A reader granted both through a door
                                                ' group and directly therefore gets two distinct
                                                ' rows.
                                                groupReaderEntry.external_id = sDoorGroupID & "_" & iGroupID & "_" & iReaderEntryID & "_" & iDoorEntryZoneID
                                                groupReaderEntry.timezone_id = iDoorEntryZoneID


                                                If lrdr Is Nothing Then
                                                    lrdr = New List(Of BaseData)
                                                End If

                                                lrdr.Add(groupReaderEntry)

                                            End If

                                            If Not groupReaderExit Is Nothing Then

                                                Dim iReaderExitID As Integer = modGeneral.NullToInteger(dtDoor.Rows(0).Item("external_exit_reader_id"), -1)
                                                Dim iDoorEntryZoneID As Integer = -1
                                                If m_bUseDoorGroupSchedule Then
                                                    iDoorEntryZoneID = modGeneral.NullToInteger(g_dbConn.GetIDFromField(GetExternalIDPrefix() & DoorSchedule.Value, "timezones", "external_id", 1, False, conn, Nothing, False), -1)
                                                Else
                                                    iDoorEntryZoneID = modGeneral.NullToInteger(g_dbConn.GetIDFromField(GetExternalIDPrefix() & iScheduleID, "timezones", "external_id", 1, False, conn, Nothing, False), -1)
                                                End If

                                                groupReaderExit.group_id = iGroupID
                                                groupReaderExit.reader_id = iReaderExitID
                                                groupReaderExit.external_id = sDoorGroupID & "_" & iGroupID & "_" & iReaderExitID & "_" & iDoorEntryZoneID
                                                groupReaderExit.timezone_id = iDoorEntryZoneID

                                                If lrdr Is Nothing Then
                                                    lrdr = New List(Of BaseData)
                                                End If

                                                lrdr.Add(groupReaderExit)

                                            End If
                                        End If
                                    Next

                                    If m_bDebugPrintXML Then
                                        RaiseLoggedEvent("Groups readers- Completed Access Level Doors in Access Level", LOG_TYPE.ERROR)
                                    End If
                                End If
                            End If
                        Next
                        If m_bDebugPrintXML Then
                            RaiseLoggedEvent("Groups readers- Completed ALL Access Level Doors data", LOG_TYPE.ERROR)
                        End If
                    End If
                End If
            End If
        End If

        Return lrdr
    End Function

    ''' <summary>
    ''' Maps a user record to UserData. external_data gets a status text, checked in this order:
    ''' expired (a valid expiry date in the past and after a fixed cutoff), not yet active (a valid
    ''' start date in the future), disabled, else empty. The first match wins, so an expired,
    ''' disabled user shows as expired. start_date takes the Created value, and end_date takes the
    ''' expiry date whether or not it is marked valid.
    ''' </summary>
    Private Function MapUser(xEl As XElement, iID As Integer, ByRef dtLastModification As DateTime) As BaseData
        'Users (XElement)

        Dim du As UserData = Nothing
        If Not xEl Is Nothing Then
            du = New UserData()

            du.first_name = xEl.Descendants("FirstName").Value()
            du.last_name = xEl.Descendants("LastName").Value()
            du.external_id = iID
            du.external_data_2 = xEl.Descendants("SiteID").Value()

            Dim sLastUpdate As String = xEl.Descendants("LastModified").Value()
            Dim dtLastUpdate As DateTime = DateTime.MinValue

            Dim bExpiryDateValid As Boolean = modGeneral.NullToBoolean(xEl.Descendants("ExpiryDateValid").Value)
            Dim dtExpiryDate As DateTime = DateTime.MinValue
            DateTime.TryParse(modGeneral.NullToString(xEl.Descendants("ExpiryDate").Value, ""), dtExpiryDate)
            du.end_date = dtExpiryDate
            Dim bStartDateValid As Boolean = modGeneral.NullToBoolean(xEl.Descendants("StartDateValid").Value)

            Dim dtStartDate As DateTime = DateTime.MinValue
            DateTime.TryParse(modGeneral.NullToString(xEl.Descendants("StartDate").Value, ""), dtStartDate)
            Dim bDisabled As Boolean = modGeneral.NullToBoolean(xEl.Descendants("DisableUser").Value)
            If dtExpiryDate < Date.Now And dtExpiryDate > New Date(2011, 2, 1) And bExpiryDateValid Then
                du.external_data = "USER EXPIRED " & dtExpiryDate.ToShortDateString & " " & dtExpiryDate.ToShortTimeString
            ElseIf dtStartDate > Date.Now And bStartDateValid Then
                du.external_data = "USER NOT YET ACTIVE"
            ElseIf bDisabled Then
                du.external_data = "User Disabled"
            Else
                du.external_data = ""
            End If

            Dim dtCreated As DateTime = DateTime.MinValue
            DateTime.TryParse(modGeneral.NullToString(xEl.Descendants("Created").Value, ""), dtCreated)
            du.start_date = dtCreated

            ' dtLastModification is ByRef and moves to the newest LastModified seen. In a partial
            ' sync, the next FindRecords call in the same loop therefore searches from there, and
            ' the final value is saved as user_modified_at.
            DateTime.TryParse(sLastUpdate, dtLastUpdate)

            If dtLastUpdate > dtLastModification Then
                dtLastModification = dtLastUpdate
            End If

        End If

        Return du
    End Function

    ''' <summary>
    ''' Builds badges from two sources. Card numbers become badges with external_id
    ''' "&lt;user&gt;_card_&lt;card number&gt;" and a facility_code taken from FamilyNumber.
    ''' Credentials become badges only when the value is not empty and their type ID is in
    ''' m_lsCredentialTypeIDs; their external_id is "&lt;user&gt;_cred_&lt;credential row ID&gt;".
    ''' The invalid text is "Card Disabled" for a disabled card, otherwise the user's status text,
    ''' so an expired user's cards carry that reason.
    ''' </summary>
    Private Function MapBadges(xEl As XElement, iID As Integer, iUserID As Integer, sExternalUserData As String) As List(Of BaseData)
        Dim lb As List(Of BaseData) = Nothing
        'Badges (XElement)

        If Not xEl Is Nothing Then
            Dim allCards As IEnumerable(Of XElement) = xEl.Descendants("UserCardNumberGroupData")
            If Not allCards Is Nothing AndAlso allCards.Count > 0 AndAlso allCards(0).Descendants("UserCardNumberGroupDataData").Count > 0 Then
                Dim allCardData As IEnumerable(Of XElement) = allCards(0).Descendants("UserCardNumberGroupDataData")
                If Not allCardData Is Nothing AndAlso allCardData.Count > 0 Then
                    lb = New List(Of BaseData)
                    For Each xBadge As XElement In allCardData
                        Dim db As New BadgeData()
                        db.user_id = iUserID
                        db.badge_no = xBadge.Descendants("CardNumber").Value
                        db.facility_code = xBadge.Descendants("FamilyNumber").Value
                        db.external_id = iID & "_card_" & xBadge.Descendants("CardNumber").Value

                        Dim bInvalid As Boolean = modGeneral.NullToBoolean(xBadge.Descendants("CardDisabled").Value)
                        If bInvalid Then
                            db.invalid = "Card Disabled"
                        Else
                            db.invalid = sExternalUserData
                        End If

                        lb.Add(db)
                    Next
                End If
            End If

            Dim allCreds As IEnumerable(Of XElement) = xEl.Descendants("UserCredentialGroupData")
            If Not allCreds Is Nothing AndAlso allCreds.Count > 0 AndAlso allCreds(0).Descendants("UserCredentialGroupDataData").Count > 0 Then
                Dim allCredData As IEnumerable(Of XElement) = allCreds(0).Descendants("UserCredentialGroupDataData")
                If Not allCredData Is Nothing AndAlso allCredData.Count > 0 Then
                    If lb Is Nothing Then
                        lb = New List(Of BaseData)
                    End If

                    'Credentials (XElement)
                    For Each xCred As XElement In allCredData

                        Dim sCredTypeID As String = xCred.Descendants("UserCredentialType").Value()
                        Dim sCredData As String = xCred.Descendants("UserCredential").Value()

                        If Not String.IsNullOrEmpty(sCredData) AndAlso m_lsCredentialTypeIDs.Contains(sCredTypeID) Then
                            Dim db As New BadgeData()
                            db.external_id = iID & "_cred_" & xCred.Descendants("DBUserCredentialGroupDataID").Value
                            db.user_id = iUserID
                            ' A value like "12:3456" gives facility 12 and badge 3456. A value
                            ' without a colon is the badge number with no facility. With more than
                            ' one colon, only the first two parts are used.
                            If sCredData.Contains(":") Then
                                Dim sSplit() As String = sCredData.Split(":"c)
                                If sSplit.Length > 1 Then
                                    db.facility_code = sSplit(0)
                                    db.badge_no = sSplit(1)
                                End If
                            Else
                                db.badge_no = sCredData
                            End If

                            db.invalid = sExternalUserData

                            lb.Add(db)
                        End If
                    Next
                End If
            End If
        End If

        Return lb
    End Function

    ''' <summary>
    ''' Access levels and area groups both become groups_users rows. The group is looked up locally:
    ''' access levels by their plain ID, area groups with the "AREAS_" prefix. The external ID is
    ''' "&lt;user&gt;_&lt;server group ID&gt;", for an area group "&lt;user&gt;_AREAS_&lt;server group ID&gt;".
    ''' </summary>
    Private Function MapGroupsUsers(xEl As XElement, iID As Integer, iUserID As Integer, conn As Common.DbConnection) As List(Of BaseData)
        Dim groups As List(Of BaseData) = Nothing

        If Not xEl Is Nothing Then
            Dim allGroups As IEnumerable(Of XElement) = xEl.Descendants("UserAccessLevelGroupData")
            If Not allGroups Is Nothing AndAlso allGroups.Count > 0 AndAlso allGroups(0).Descendants("UserAccessLevelGroupDataData").Count > 0 Then
                Dim allGroupData As IEnumerable(Of XElement) = allGroups(0).Descendants("UserAccessLevelGroupDataData")
                If Not allGroupData Is Nothing AndAlso allGroupData.Count > 0 Then
                    groups = New List(Of BaseData)

                    For Each xGrpUser As XElement In allGroupData
                        Dim gu As New GroupUserData

                        gu.user_id = iUserID
                        ' The groups must already exist locally. UpdateGroupsAndGroupsReaders runs
                        ' before this step in both update orders.
                        gu.group_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & modGeneral.NullToString(xGrpUser.Descendants("UserAccessLevel").Value, ""), "groups", "external_id", 1, False, conn, Nothing, False)
                        gu.external_id = iID & "_" & modGeneral.NullToString(xGrpUser.Descendants("UserAccessLevel").Value, "")

                        groups.Add(gu)
                    Next
                End If
            End If

            Dim listGroupZones As IEnumerable(Of XElement) = xEl.Descendants("UserAreaGroupGroupData")
            If Not listGroupZones Is Nothing AndAlso listGroupZones.Count > 0 AndAlso listGroupZones(0).Descendants("UserAreaGroupGroupDataData").Count > 0 Then
                Dim listGroupZoneData As IEnumerable(Of XElement) = listGroupZones(0).Descendants("UserAreaGroupGroupDataData")
                If Not listGroupZoneData Is Nothing AndAlso listGroupZoneData.Count > 0 Then
                    If groups Is Nothing Then
                        groups = New List(Of BaseData)
                    End If

                    For Each xArea As XElement In listGroupZoneData
                        Dim gu As New GroupUserData

                        gu.user_id = iUserID
                        gu.group_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & "AREAS_" & modGeneral.NullToString(xArea.Descendants("UserAreaGroup").Value, ""), "groups", "external_id", 1, False, conn, Nothing, False)
                        gu.external_id = iID & "_AREAS_" & modGeneral.NullToString(xArea.Descendants("UserAreaGroup").Value, "")

                        groups.Add(gu)
                    Next
                End If
            End If
        End If

        Return groups
    End Function

    ''' <summary>
    ''' Creates a picture only when image bytes exist, so the empty CImageData that GetUserPicture
    ''' returns on failure yields Nothing. external_id and employee_no are both the user's server
    ''' record ID.
    ''' </summary>
    Private Function MapPictures(imagedata As CImageData, iID As Integer) As BaseData
        Dim bp As PictureData = Nothing
        If Not imagedata Is Nothing Then
            If Not imagedata.Bytes Is Nothing AndAlso imagedata.Bytes.Count > 0 Then
                bp = New PictureData


                bp.external_id = iID
                bp.picture = imagedata.Bytes.ToArray()

                bp.employee_no = iID

            End If
        End If

        Return bp
    End Function

    ''' <summary>
    ''' Each door becomes two readers, "&lt;door&gt;_Entry" and "&lt;door&gt;_Exit", named after the
    ''' door with " Entry" or " Exit" appended. Both carry ControllerID in external_data and SiteID
    ''' in external_data_2. MapDoors and AddActivity find them again through these suffixes.
    ''' </summary>
    Private Function MapReaders(xEl As XElement, iID As Integer) As List(Of BaseData)
        'Doors = Readers
        Dim lbd As List(Of BaseData) = Nothing
        If Not xEl Is Nothing Then
            lbd = New List(Of BaseData)


            'Add the entry reader
            Dim dElEntry As New ReaderData()
            Dim dElExit As New ReaderData()
            dElEntry.external_id = iID & "_Entry"
            dElEntry.external_data = xEl.Descendants("ControllerID").Value
            dElEntry.external_data_2 = xEl.Descendants("SiteID").Value

            dElExit.external_id = iID & "_Exit"
            dElExit.external_data = xEl.Descendants("ControllerID").Value
            dElExit.external_data_2 = xEl.Descendants("SiteID").Value

            Dim name As String = xEl.Descendants("Name").Value

            dElEntry.name = name & " Entry"
            dElExit.name = name & " Exit"


            lbd.Add(dElEntry)
            lbd.Add(dElExit)

        End If

        Return lbd
    End Function

    ''' <summary>
    ''' Maps a door and resolves its zones and readers to local IDs. AreaInsideDoor becomes zone_2
    ''' and AreaOutsideDoor zone_1, which is why an entry event moves a user from zone_1 to zone_2.
    ''' If either lookup does not give a positive ID, the door's current local zones fill only the
    ''' missing side. The reader IDs come from the suffixed IDs MapReaders assigns;
    ''' UpdateDoorsAndReaders raises those readers before mapping doors.
    ''' </summary>
    Private Function MapDoors(xEl As XElement, iID As Integer, conn As Common.DbConnection) As BaseData
        'Doors = Readers
        Dim bd As DoorData = Nothing
        If Not xEl Is Nothing Then
            bd = New DoorData()
            bd.external_id = iID
            bd.external_data = xEl.Descendants("ControllerID").Value
            bd.external_data_2 = xEl.Descendants("SiteID").Value
            bd.name = xEl.Descendants("Name").Value

            bd.zone_2_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & xEl.Descendants("AreaInsideDoor").Value, "zones", "external_id", 1, False, conn, Nothing, False)
            bd.zone_1_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & xEl.Descendants("AreaOutsideDoor").Value, "zones", "external_id", 1, False, conn, Nothing, False)

            If modGeneral.NullToInteger(bd.zone_2_id, -1) < 1 Or modGeneral.NullToString(bd.zone_1_id, "") < 1 Then
                'FAILED to get the zone, use the data already in the DB
                Dim sErr As String = ""
                Dim sSQLDoorZones As String
                sSQLDoorZones = "SELECT zone_1_id, zone_2_id FROM doors WHERE deleted_at IS NULL AND external_id='" & GetExternalIDPrefix() & iID & "'"
                Dim dtDoorZones As DataTable = g_dbConn.GetDataTableBySQL(sSQLDoorZones, conn, Nothing, sErr)
                If Not dtDoorZones Is Nothing AndAlso dtDoorZones.Rows.Count > 0 Then
                    If modGeneral.NullToInteger(bd.zone_1_id, -1) < 1 Then
                        bd.zone_1_id = modGeneral.NullToInteger(dtDoorZones.Rows(0)("zone_1_id"), -1)
                    End If

                    If modGeneral.NullToInteger(bd.zone_2_id, -1) < 1 Then
                        bd.zone_2_id = modGeneral.NullToInteger(dtDoorZones.Rows(0)("zone_2_id"), -1)
                    End If
                End If

            End If

            bd.external_entry_reader_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & iID & "_Entry", "readers", "external_id", 1, False, conn, Nothing, False)
            bd.external_exit_reader_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & iID & "_Exit", "readers", "external_id", 1, False, conn, Nothing, False)
        End If

        Return bd
    End Function

    ''' <summary>
    ''' Areas become zones with the area name and the server record ID as external_id.
    ''' </summary>
    Private Function MapZones(xEl As XElement, iID As Integer) As BaseData
        'Zones (XElement)
        Dim z As ZoneData = Nothing
        If Not xEl Is Nothing Then
            z = New ZoneData()
            z.name = xEl.Descendants("Name").Value
            z.external_id = iID
        End If

        Return z
    End Function

    ''' <summary>
    ''' Links an area group to zones. With IncludeAllAreas it adds one row per entry of
    ''' htZoneMapping, which holds the local zones that have an external ID. Otherwise each Area
    ''' element is resolved to a local zone by its prefixed ID. external_id is
    ''' "&lt;group&gt;_&lt;zone&gt;" built from local IDs, so group 9 and zone 3 give "9_3". The
    ''' function returns a list on every path, empty when nothing maps.
    ''' </summary>
    Private Function MapGroupsZones(xEl As XElement, iID As Integer, conn As Common.DbConnection, htZoneMapping As Hashtable) As List(Of BaseData)

        Dim gzs As New List(Of BaseData)

        If Not xEl Is Nothing Then
            Dim bIncludeAllZones As Boolean = CBool(xEl.Descendants("IncludeAllAreas").Value)

            If bIncludeAllZones Then
                'Loop through the zone list and add all the enties
                For Each de As DictionaryEntry In htZoneMapping
                    Dim gz As New GroupZoneData
                    gz.group_id = iID
                    gz.zone_id = CInt(de.Value)
                    gz.external_id = gz.group_id & "_" & gz.zone_id
                    gzs.Add(gz)
                Next
            Else
                Dim allZones As IEnumerable(Of XElement) = xEl.Descendants("AreaGroupData")
                If Not allZones Is Nothing AndAlso allZones.Count > 0 AndAlso allZones(0).Descendants("AreaGroupDataData").Count > 0 Then
                    Dim allZoneData As IEnumerable(Of XElement) = allZones(0).Descendants("AreaGroupDataData")
                    If Not allZoneData Is Nothing AndAlso allZoneData.Count > 0 Then


                        For Each xAG As XElement In allZoneData

                            Dim gz As New GroupZoneData
                            gz.group_id = iID
                            gz.zone_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & xAG.Descendants("Area").Value, "zones", "external_id", 1, False, conn, Nothing, False)

                            gz.external_id = gz.group_id & "_" & gz.zone_id

                            gzs.Add(gz)
                        Next
                    End If
                End If
            End If
        End If

        Return gzs
    End Function

    Private Function GetDoorsSQL() As String
        Return "SELECT d.id as door_id, d.name as door_name," & vbNewLine &
               "           d.zone_1_id, d.zone_2_id, z1.name as zone_1_name, z2.name as zone_2_name," & vbNewLine &
               "           rExit.name as reader_exit_name, rEntry.name as reader_entry_name, rEntry.id as reader_entry_id, rExit.id as reader_exit_id" & vbNewLine &
               "           FROM doors d " & vbNewLine &
               "           LEFT JOIN readers rExit ON d.external_exit_reader_id = rExit.id " & vbNewLine &
               "           LEFT JOIN readers rEntry ON d.external_entry_reader_id = rEntry.id " & vbNewLine &
               "           LEFT JOIN zones z1 ON d.zone_1_id = z1.id" & vbNewLine &
               "           LEFT JOIN zones z2 ON d.zone_2_id = z2.id" & vbNewLine &
               "           WHERE d.external_id = @door AND d.deleted_at IS NULL "
    End Function

    ''' <summary>
    ''' Maps a granted-access event to a badge activity. The user must exist locally. The badge
    ''' joins only when its number matches, so badge_id is -1 for an unknown card. An activity for
    ''' the same user within two seconds either side of an existing one is dropped. The door sets
    ''' the zones and reader: entry goes from zone_1 to zone_2 on the entry reader, and exit does
    ''' the reverse on the exit reader.
    ''' </summary>
    Private Function MapBadgeActivities(xEl As XElement, iID As Integer, conn As Common.DbConnection) As BaseData
        Dim ba As BadgeActivityData = Nothing
        Dim sErr As String = ""

        If Not xEl Is Nothing Then
            Dim eventData As cEventData = Nothing

            Try
                eventData = New cEventData(xEl)
            Catch ex As Exception
                If ex.Message.Contains(INVALID_TIMESTAMP_ERROR_MSG) Then
                    RaiseLoggedEvent("Failed to parse event data. " & ex.Message, LOG_TYPE.ERROR)
                End If
                Return Nothing
            End Try
            ba = New BadgeActivityData()
            ba.external_id = iID
            ba.timestamp = eventData.dtTimestamp

            ' Only access-granted event types pass cEventData, so every mapped activity is an
            ' allowed one.
            ba.entry_granted = True
            ba.notes = "ALLOW"

            Dim sql As String
            sql = "SELECT u.id as user_id, u.first_name, u.last_name, b.id as badge_id" & vbNewLine &
                        "                            FROM users u " & vbNewLine &
                        "                            LEFT JOIN badges b ON b.user_id = u.id AND b.deleted_at IS NULL AND b.badge_no=@badge" & vbNewLine &
                        "                            WHERE u.external_id=@user"

            Dim params As New List(Of Common.DbParameter)
            params.Add(g_dbConn.NewDbParameter("badge", DbType.String, eventData.sBadge))
            params.Add(g_dbConn.NewDbParameter("user", DbType.String, GetExternalIDPrefix() & eventData.sUserID))

            Dim dtData As DataTable = g_dbConn.GetDataTableBySQL(sql, params, conn, Nothing, sErr)

            ' An event whose user is unknown locally is logged and dropped, and so is one whose
            ' door is unknown.
            If Not dtData Is Nothing AndAlso dtData.Rows.Count > 0 Then
                ba.user_id = modGeneral.NullToInteger(dtData.Rows(0).Item("user_id"), -1)
                ba.user_name = modGeneral.NullToString(dtData.Rows(0).Item("last_name"), "") & ", " & modGeneral.NullToString(dtData.Rows(0).Item("first_name"), "")
                ba.badge_id = modGeneral.NullToInteger(dtData.Rows(0).Item("badge_id"), -1)
                ba.badge_no = eventData.sBadge

                ' Duplicate window: for a timestamp of 10:00:05, rows strictly between 10:00:03
                ' and 10:00:07 for the same user count as duplicates.
                Dim dtTimestampLower As DateTime = ba.timestamp.AddSeconds(-2)
                Dim dtTimestampUpper As DateTime = ba.timestamp.AddSeconds(2)

                Dim sTimestampHigh As String = Format(dtTimestampLower, "yyyy-MM-dd HH:mm:ss.FFFFFFF")
                Dim sTimestampLow As String = Format(dtTimestampUpper, "yyyy-MM-dd HH:mm:ss.FFFFFFF")


                'See if this is a duplicate at from a different door
                Dim iDupCheck As Integer = g_dbConn.ExecuteScalarQuery("select id from badge_activities where user_id=" & ba.user_id & " AND timestamp > '" & sTimestampHigh & "' AND timestamp < '" & sTimestampLow & "' ", "", conn, Nothing, "")
                If iDupCheck > 0 Then
                    'this is a dup.  We will save this for lastZone
                    Return Nothing
                End If


                'get door name
                Dim doorsSql As String = GetDoorsSQL()

                Dim paramsDoor As New List(Of Common.DbParameter)
                paramsDoor.Add(g_dbConn.NewDbParameter("door", DbType.String, GetExternalIDPrefix() & eventData.sDoorID))

                Dim dtDoor As DataTable = g_dbConn.GetDataTableBySQL(doorsSql, paramsDoor, conn, Nothing, sErr)

                If Not dtDoor Is Nothing AndAlso dtDoor.Rows.Count > 0 Then

                    ba.door_id = modGeneral.NullToInteger(dtDoor.Rows(0).Item("door_id"), -1)
                    ba.door_name = modGeneral.NullToString(dtDoor.Rows(0).Item("door_name"), "")

                    If eventData.bIsEntry Then
                        'Entry
                        ba.zone_start_id = modGeneral.NullToInteger(dtDoor.Rows(0).Item("zone_1_id"), -1)
                        ba.zone_start_name = modGeneral.NullToString(dtDoor.Rows(0).Item("zone_1_name"), "")

                        ba.zone_end_id = modGeneral.NullToInteger(dtDoor.Rows(0).Item("zone_2_id"), -1)
                        ba.zone_end_name = modGeneral.NullToString(dtDoor.Rows(0).Item("zone_2_name"), "")

                        ba.reader_id = modGeneral.NullToInteger(dtDoor.Rows(0).Item("reader_entry_id"), -1)
                        ba.reader_name = modGeneral.NullToString(dtDoor.Rows(0).Item("reader_entry_name"), "")
                    Else
                        'Exit
                        ba.zone_start_id = modGeneral.NullToInteger(dtDoor.Rows(0).Item("zone_2_id"), -1)
                        ba.zone_start_name = modGeneral.NullToString(dtDoor.Rows(0).Item("zone_2_name"), "")

                        ba.zone_end_id = modGeneral.NullToInteger(dtDoor.Rows(0).Item("zone_1_id"), -1)
                        ba.zone_end_name = modGeneral.NullToString(dtDoor.Rows(0).Item("zone_1_name"), "")

                        ba.reader_id = modGeneral.NullToInteger(dtDoor.Rows(0).Item("reader_exit_id"), -1)
                        ba.reader_name = modGeneral.NullToString(dtDoor.Rows(0).Item("reader_exit_name"), "")
                    End If

                Else
                    RaiseLoggedEvent("Door not found. External Door ID: " & eventData.sDoorID, LOG_TYPE.ERROR)
                    Return Nothing
                End If
            Else
                RaiseLoggedEvent("User not found. External User ID: " & eventData.sUserID, LOG_TYPE.ERROR)
                Return Nothing
            End If
        Else
            RaiseLoggedEvent("Empty XML Provided", LOG_TYPE.ERROR)
        End If

        Return ba
    End Function

    ''' <summary>
    ''' Parses the fields both event mappers need, and throws for anything that is not an
    ''' access-granted event. Entry types are 799 and 891 and exit types are 800 and 892, compared
    ''' as strings against EventTypeID. RecordIndex1 holds the user's server ID and RecordIndex2 the
    ''' door's, the same layout BuildXMLString writes.
    ''' </summary>
    Private Class cEventData
        Public sEventType As String = ""
        Public bIsEntry As Boolean = False
        Public sUserID As String = ""
        Public sDoorID As String = ""
        Public sTimestamp As String = ""
        Public dtTimestamp As DateTime
        Public sUserName As String = ""
        Public sBadge As String = ""

        Public Sub New(xEl As XElement)

            sEventType = xEl.Descendants("EventTypeID").Value

            If sEventType = AccessGrantedEntry.ToString Or sEventType = AccessGrantedEntryToDoorUsingCredentials.ToString Then
                bIsEntry = True
            ElseIf sEventType = AccessGrantedExit.ToString Or sEventType = AccessGrantedExitToDoorUsingCredentials.ToString Then
                bIsEntry = False
            Else
                Throw New Exception("Invalid Event Type")
            End If

            sUserID = xEl.Descendants("RecordIndex1").Value
            sDoorID = xEl.Descendants("RecordIndex2").Value


            ' The timestamp comes from the Field element. Text without an offset parses as local
            ' time and is converted to UTC here; AddActivity converts back to local time before
            ' sending.
            sTimestamp = xEl.Descendants("Field").Value
            If Not DateTime.TryParse(sTimestamp, dtTimestamp) Then
                Throw New Exception(INVALID_TIMESTAMP_ERROR_MSG & sTimestamp)
            End If

            dtTimestamp = dtTimestamp.ToUniversalTime

            sUserName = xEl.Descendants("UserName").Value

        End Sub
    End Class

    ''' <summary>
    ''' Event type IDs shared by cEventData when reading events and by AddActivity when writing
    ''' them.
    ''' </summary>
    Private Const AccessGrantedEntry As Integer = 799
    Private Const AccessGrantedExit As Integer = 800
    Private Const AccessDenied As Integer = 783

    Private Const AccessGrantedEntryToDoorUsingCredentials As Integer = 891
    Private Const AccessGrantedExitToDoorUsingCredentials As Integer = 892

    ''' <summary>
    ''' Maps a granted-access event to the user's current zone. Entry puts the user in the door's
    ''' zone_2 and exit in zone_1, with the matching reader as last seen. The event is skipped when
    ''' a badge activity for the same user already exists within two seconds of it. external_id is
    ''' the prefixed user ID, unlike the unprefixed IDs the other mappers assign.
    ''' </summary>
    Private Function MapUserLastZone(xEl As XElement, iID As Integer, conn As Common.DbConnection) As BaseData
        Dim uiz As UserLastZoneData = Nothing
        Dim sErr As String = ""
        Dim bIsEntry As Boolean = False
        If Not xEl Is Nothing Then
            Dim eventData As cEventData = Nothing

            Try
                eventData = New cEventData(xEl)
            Catch ex As Exception
                If ex.Message.Contains(INVALID_TIMESTAMP_ERROR_MSG) Then
                    RaiseLoggedEvent("Failed to parse event data. " & ex.Message, LOG_TYPE.ERROR)
                End If
                Return Nothing
            End Try

            bIsEntry = eventData.bIsEntry

            ' Example: an event at 10:00:05 checks for activities strictly between 10:00:03 and
            ' 10:00:07.
            Dim dtTimestampLower As DateTime = eventData.dtTimestamp.AddSeconds(-2)
            Dim dtTimestampUpper As DateTime = eventData.dtTimestamp.AddSeconds(2)

            Dim sTimestampLow As String = Format(dtTimestampLower, "yyyy-MM-dd HH:mm:ss.FFFFFFF")
            Dim sTimestampHigh As String = Format(dtTimestampUpper, "yyyy-MM-dd HH:mm:ss.FFFFFFF")


            'See if this is a duplicate at from a different door
            Dim sDupSql As String = "select ba.id from badge_activities ba " & vbNewLine &
                                    "LEFT JOIN users u ON u.id = ba.user_id" &
                                    " where u.external_id=@user AND ba.timestamp > '" & sTimestampLow & "' AND ba.timestamp < '" & sTimestampHigh & "' "
            Dim paramsDup As New List(Of Common.DbParameter)
            paramsDup.Add(g_dbConn.NewDbParameter("user", DbType.String, GetExternalIDPrefix() & eventData.sUserID))
            Dim dtDup As DataTable = g_dbConn.GetDataTableBySQL(sDupSql, paramsDup, conn, Nothing, sErr)
            Dim iDupCheck As Integer = -1
            If Not dtDup Is Nothing AndAlso dtDup.Rows.Count > 0 Then
                iDupCheck = modGeneral.NullToInteger(dtDup.Rows(0).Item(0), -1)
            End If
            If iDupCheck > 0 Then
                'this is a dup.  We will save this for lastZone
                Return Nothing
            End If

            uiz = New UserLastZoneData()
            uiz.external_id = GetExternalIDPrefix() & eventData.sUserID
            uiz.current_zone_timestamp = eventData.dtTimestamp
            uiz.last_seen_timestamp = uiz.current_zone_timestamp

            Dim doorsSql As String = GetDoorsSQL()

            Dim paramsDoor As New List(Of Common.DbParameter)
            paramsDoor.Add(g_dbConn.NewDbParameter("door", DbType.String, GetExternalIDPrefix() & eventData.sDoorID))

            Dim dtDoor As DataTable = g_dbConn.GetDataTableBySQL(doorsSql, paramsDoor, conn, Nothing, sErr)

            If Not dtDoor Is Nothing AndAlso dtDoor.Rows.Count > 0 Then
                If bIsEntry Then
                    'Entry
                    uiz.current_zone_id = modGeneral.NullToInteger(dtDoor.Rows(0).Item("zone_2_id"), -1)
                    uiz.last_seen_reader_id = modGeneral.NullToInteger(dtDoor.Rows(0).Item("reader_entry_id"), -1)
                Else
                    'Exit
                    uiz.current_zone_id = modGeneral.NullToInteger(dtDoor.Rows(0).Item("zone_1_id"), -1)
                    uiz.last_seen_reader_id = modGeneral.NullToInteger(dtDoor.Rows(0).Item("reader_exit_id"), -1)
                End If
            Else
                RaiseLoggedEvent("Door not found. External Door ID: " & eventData.sDoorID, LOG_TYPE.ERROR)
                Return Nothing
            End If

        Else
            RaiseLoggedEvent("Empty XML Provided", LOG_TYPE.ERROR)
        End If

        Return uiz
    End Function

    ''' <summary>
    ''' Delegate shapes for UpdateGenericTable. The GetData functions fill one page and report
    ''' paging and success through ByRef flags. The map functions turn one record's XML and server
    ''' ID into BaseData, optionally with an open connection, and the handlers receive whole lists.
    ''' </summary>
    Public Delegate Function GetDataDelegate(logon As Logon, bPartial As Boolean, ByRef bMoreData As Boolean, iRequestCounter As Integer, ByRef bRet As Boolean) As Hashtable
    Public Delegate Function GetDataDelegateNameIDOnly(logon As Logon) As DeviceNames

    Public Delegate Sub DelegateRecordDeleted(lst As List(Of BaseData))

    Public Delegate Function BaseDataDelegateMapData(xEl As XElement, iId As Integer) As BaseData
    Public Delegate Function BaseDataDelegateMapDataNameIDOnly(sName As String, iId As Integer) As BaseData

    Public Delegate Function BaseDataLookupTableDelegateMapData(xEl As XElement, iId As Integer, conn As Common.DbConnection) As BaseData
    Public Delegate Function BaseDataLookupTableDelegateMapDataNameIDOnly(sName As String, iId As Integer, conn As Common.DbConnection) As BaseData

    Public Delegate Sub DelegateRecordsUpdated(lst As List(Of BaseData))

    ''' <summary>
    ''' Generic page loop. It calls GetDataFunction until bMoreData is cleared or Nothing comes
    ''' back. Each record is mapped with the lookup mapper when one is given, opening a connection
    ''' for it, otherwise with the plain mapper. All mapped rows go to updatedFunction in one call.
    ''' GetDeletedRecords runs only when every page succeeded and the table is not an event table,
    ''' so a failed page never marks records as removed.
    ''' </summary>
    Private Function UpdateGenericTable(logon As Logon, GetDataFunction As GetDataDelegate,
                                        sXPETableName As String, mapDataFunction As BaseDataDelegateMapData, mapRelatedDataFunction As BaseDataLookupTableDelegateMapData,
                                        updatedFunction As DelegateRecordsUpdated, deletedFunction As DelegateRecordDeleted, bPartial As Boolean) As Boolean


        Dim bRet As Boolean = True

        Dim lDataObjects As New List(Of BaseData)
        Dim lDeletedObjects As New List(Of BaseData)

        Dim conn As Common.DbConnection = Nothing
        'ID Start at 1, unless dealing with events, which continue from the last event record




        Dim bMoreData As Boolean = True

        Dim bUseLastEventRecord As Boolean = False
        Dim iRequestCounter As Integer = 1
        ' Event tables page by event ID rather than page number: the counter starts at the saved
        ' cursor and rises to the highest event ID seen. Example: with cursor 500 and events 501
        ' to 650, the next call sends 650; when a call returns nothing, the loop ends and 650 is
        ' saved.
        If sXPETableName = "badge_activities" Or sXPETableName = "users_last_zone" Then
            bUseLastEventRecord = True
            iRequestCounter = m_iLastEventRecord
        End If


        Try
            Dim ht As Hashtable = Nothing

            If Not GetDataFunction Is Nothing Then

                ' Only the lookup mappers take a connection, so none is opened for the plain ones.
                If Not mapRelatedDataFunction Is Nothing Then
                    conn = g_dbConn.CreateDbConnection()
                    conn.Open()
                End If


                While bMoreData
                    Dim status As Boolean = True

                    ' status reports the page's success separately from ht. A page with some
                    ' failed records still maps the records it got, but blocks removals.
                    ht = GetDataFunction(logon, bPartial, bMoreData, iRequestCounter, status)
                    If Not status Then
                        bRet = False
                    End If

                    If Not bUseLastEventRecord Then
                        iRequestCounter = iRequestCounter + 1
                    End If


                    If Not ht Is Nothing Then
                        For Each de As DictionaryEntry In ht
                            Dim bd As BaseData = Nothing
                            If Not mapRelatedDataFunction Is Nothing Then
                                ' de.Key goes through CInt, so event keys, which are EventID
                                ' strings from GetEvents, must be numeric.
                                bd = mapRelatedDataFunction(CType(de.Value, XElement), CInt(de.Key), conn)
                            Else
                                bd = mapDataFunction(CType(de.Value, XElement), CInt(de.Key))
                            End If

                            If bUseLastEventRecord Then
                                Dim iEventRecordID As Integer = CInt(de.Key)
                                If iRequestCounter < iEventRecordID Then
                                    iRequestCounter = iEventRecordID
                                End If
                            End If

                            If Not bd Is Nothing Then
                                lDataObjects.Add(bd)
                            End If
                        Next
                    Else
                        ' A Nothing page ends paging and counts as a failure.
                        bRet = False
                        Exit While
                    End If
                End While

                ' UpdateGenericTable only moves the cursor forward. It is persisted through the
                ' last_event state change, which SetSettings reads back.
                If bUseLastEventRecord Then
                    If iRequestCounter > m_iLastEventRecord Then
                        m_iLastEventRecord = iRequestCounter

                        RaiseTableStateChangedFromDataManager("last_event", m_iLastEventRecord)
                    End If
                End If

            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to update " & sXPETableName & ": " & ex.Message, LOG_TYPE.ERROR)
        Finally
            If Not conn Is Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        ' Event tables pass no delete handler, so they are excluded here by name. Every other
        ' table must pass one, because it is called without a Nothing check.
        If bRet Then
            If sXPETableName <> "badge_activities" And sXPETableName <> "users_last_zone" Then
                'Find Deleted Records
                lDeletedObjects = GetDeletedRecords(sXPETableName, lDataObjects, True, Nothing)
                If lDeletedObjects.Count > 0 Then
                    deletedFunction(lDeletedObjects)
                End If
            End If
        End If

        ' Mapped rows are raised even after a failure, so partial results still reach the handler.
        If lDataObjects.Count > 0 Then
            updatedFunction(lDataObjects)
        End If

        Return bRet
    End Function


    ''' <summary>
    ''' Syncs schedules as timezones, then their intervals. Timezones are raised first because each
    ''' interval needs the local timezone ID, looked up by the prefixed schedule ID. Removals for
    ''' each run only when the download succeeded, so a failed request never removes timezones.
    ''' </summary>
    Private Function UpdateTimezonesAndIntervals(logon As Logon, bPartial As Boolean) As Boolean

        Dim bRet As Boolean = True

        Dim lTimezones As List(Of BaseData) = Nothing
        Dim lTimezoneIntervals As List(Of BaseData) = Nothing

        Dim lTimezonesDeleted As List(Of BaseData) = Nothing
        Dim lTimezoneIntervalsDeleted As List(Of BaseData) = Nothing

        Dim conn As Common.DbConnection = Nothing


        Dim bMoreData As Boolean = True

        Dim status As Boolean = True
        Dim ht As Hashtable = GetTimezones(logon, bPartial, bMoreData, status)
        If Not status Then
            bRet = False
        End If

        If Not ht Is Nothing Then
            lTimezones = New List(Of BaseData)

            If ht.Count > 0 Then
                For Each de As DictionaryEntry In ht
                    'Map First
                    Dim bdTimezone As BaseData = MapTimezones(CType(de.Value, XElement), CInt(de.Key))
                    If Not bdTimezone Is Nothing Then
                        lTimezones.Add(bdTimezone)
                    End If
                Next
            End If
        Else
            bRet = False
        End If

        If Not lTimezones Is Nothing Then
            If bRet Then
                lTimezonesDeleted = GetDeletedRecords("timezones", lTimezones, True, Nothing)
                If lTimezonesDeleted.Count > 0 Then
                    RaiseTimezonesRemoved(lTimezonesDeleted)
                End If
            End If

            If lTimezones.Count > 0 Then
                RaiseTimezonesUpdated(lTimezones)
            End If
        End If

        If Not ht Is Nothing Then
            lTimezoneIntervals = New List(Of BaseData)
            If ht.Count > 0 Then
                Try
                    conn = g_dbConn.CreateDbConnection()
                    conn.Open()
                    For Each de As DictionaryEntry In ht
                        ' Interval external IDs are built from the local timezone ID, so they
                        ' follow the local database rather than the server IDs.
                        Dim iTimezoneID As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & CStr(de.Key), "timezones", "external_id", 1, False, conn, Nothing, False)
                        Dim lbd As List(Of BaseData) = MapTimezoneIntervals(CType(de.Value, XElement), iTimezoneID, conn)
                        If Not lbd Is Nothing Then
                            lTimezoneIntervals.AddRange(lbd)
                        End If
                    Next
                Catch ex As Exception
                    bRet = False
                    RaiseLoggedEvent("Failed to update readers: " & ex.Message, LOG_TYPE.ERROR)
                Finally
                    If Not conn Is Nothing Then
                        If conn.State = ConnectionState.Open Then
                            conn.Close()
                        End If
                        conn.Dispose()
                        conn = Nothing
                    End If
                End Try
            End If
        Else
            bRet = False
        End If

        If Not lTimezoneIntervals Is Nothing Then
            If bRet Then
                lTimezoneIntervalsDeleted = GetDeletedRecords("timezone_intervals", lTimezoneIntervals, True, Nothing)
                If lTimezoneIntervalsDeleted.Count > 0 Then
                    RaiseTimezoneIntervalsRemoved(lTimezoneIntervalsDeleted)
                End If
            End If

            If lTimezoneIntervals.Count > 0 Then
                RaiseTimezoneIntervalsUpdated(lTimezoneIntervals)
            End If
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Runs three phases in order. Door groups are read first into htDoorGroup, mapping each door
    ''' group ID to its door and schedule pairs; any failure there returns False before any group
    ''' changes. Access levels are then paged, raised as groups and expanded into group readers;
    ''' area groups follow and are expanded into group zones. lGroups collects both kinds because
    ''' they share one table, so removal sees every live group.
    ''' </summary>
    Private Function UpdateGroupsAndGroupsReaders(logon As Logon, bPartial As Boolean) As Boolean
        Dim bRet As Boolean = True

        Dim lGroups As New List(Of BaseData)
        Dim lGroupsDeleted As List(Of BaseData) = Nothing

        Dim lGroupsReaders As New List(Of BaseData)
        Dim lGroupsReadersDeleted As List(Of BaseData) = Nothing

        Dim lGroupsZones As New List(Of BaseData)
        Dim lGroupsZonesDeleted As List(Of BaseData) = Nothing

        Dim conn As Common.DbConnection = Nothing

        Dim htDoorGroup As New Hashtable

        Dim bMoreData As Boolean = True
        Dim iRequestCounter As Integer = 1


        'DoorGroup Mapper
        While bMoreData
            Dim status As Boolean = True
            Dim htDGTemp As Hashtable = getDoorGroups(logon, bPartial, bMoreData, iRequestCounter, status)
            If Not status Then
                bRet = False
            End If
            iRequestCounter += 1
            If Not htDGTemp Is Nothing Then
                For Each de As DictionaryEntry In htDGTemp
                    Dim lDoorSchedule As List(Of KeyValuePair(Of Integer, Integer)) = MapDoorGroup(CType(de.Value, XElement))
                    If Not lDoorSchedule Is Nothing Then
                        ' Keyed by the door group ID as a string because MapGroupsReaders looks it
                        ' up with the text of the AccessLevelDoorGroup element.
                        htDoorGroup(de.Key.ToString) = lDoorSchedule
                    End If
                Next
            Else
                bRet = False
                Exit While
            End If
        End While

        If Not bRet Then
            Return False
        End If

        'Groups
        iRequestCounter = 1
        bMoreData = True
        While bMoreData
            Dim htGroups As Hashtable = Nothing
            Dim bGroupsStatus As Boolean = True
            htGroups = GetGroups(logon, bPartial, bMoreData, iRequestCounter, bGroupsStatus)
            If Not bGroupsStatus Then
                bRet = False
            End If

            iRequestCounter += 1

            Dim lGroupsTemp As List(Of BaseData) = Nothing

            If Not htGroups Is Nothing Then
                lGroupsTemp = New List(Of BaseData)
                If htGroups.Count > 0 Then
                    For Each de As DictionaryEntry In htGroups
                        'Map First
                        Dim bdGroup As BaseData = MapGroups(CType(de.Value, XElement), CInt(de.Key))
                        If Not bdGroup Is Nothing Then
                            lGroupsTemp.Add(bdGroup)
                        End If
                    Next
                End If
            Else
                bRet = False
            End If

            If Not bRet Then
                Exit While
            End If

            'Send them for insertion/update
            If Not lGroupsTemp Is Nothing Then
                If lGroupsTemp.Count > 0 Then

                    ' Only external IDs are kept for the removal lookup, so the full objects are
                    ' not held across pages.
                    For Each lg As BaseData In lGroupsTemp
                        'Create a new Group object (not GroupZone)
                        Dim bd As New BaseData
                        bd.external_id = lg.external_id

                        'Add them to the list of group objects for deletion
                        lGroups.Add(bd)
                    Next

                    'Raise the event with the data
                    RaiseGroupsUpdated(lGroupsTemp)
                End If
            End If

            If Not htGroups Is Nothing Then
                'Map groups readers and send events
                Dim lgr As List(Of BaseData) = Nothing
                If htGroups.Count > 0 Then
                    lgr = New List(Of BaseData)
                    Try
                        conn = g_dbConn.CreateDbConnection()
                        conn.Open()
                        For Each de As DictionaryEntry In htGroups

                            ' The group must already exist locally, so RaiseGroupsUpdated for this
                            ' page comes before the lookup of its local ID.
                            Dim iGroupID As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & CStr(de.Key), "groups", "external_id", 1, False, conn, Nothing, False)
                            Dim lgrTemp As List(Of BaseData) = MapGroupsReaders(CType(de.Value, XElement), iGroupID, conn, htDoorGroup)

                            If Not lgrTemp Is Nothing Then
                                'Save all the group_readers for deletion lookup
                                lgr.AddRange(lgrTemp)
                            End If
                        Next

                        If Not lgr Is Nothing Then
                            If lgr.Count > 0 Then
                                For Each LG As BaseData In lgr
                                    Dim bd As New BaseData
                                    bd.external_id = LG.external_id

                                    'Add them to the list of group readers objects for deletion
                                    lGroupsReaders.Add(bd)
                                Next


                                RaiseGroupsReadersUpdated(lgr)
                            End If
                        End If
                    Catch ex As Exception
                        bRet = False
                        RaiseLoggedEvent("Failed to update Groups: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
                        ' Exit While inside Try still runs Finally, so the connection is closed.
                        Exit While
                    Finally
                        If Not conn Is Nothing Then
                            If conn.State = ConnectionState.Open Then
                                conn.Close()
                            End If
                            conn.Dispose()
                            conn = Nothing
                        End If

                    End Try
                End If
            Else
                bRet = False
                Exit While
            End If


        End While



        ' Local zones with an external ID, keyed by that stored ID with the local ID as value;
        ' MapGroupsZones uses only the values. It is read after the zone sync, so include-all area
        ' groups link to every current zone.
        Dim htZoneMapping As New Hashtable()
        'get the zone data so we can load the groups_zones table properly
        Dim groupZoneSQL As String = "SELECT id, external_id FROM zones WHERE external_id IS NOT NULL AND deleted_at IS NULL"
        Dim dtZones As DataTable = g_dbConn.GetDataTableBySQL(groupZoneSQL)
        If dtZones IsNot Nothing Then
            For Each dr As DataRow In dtZones.Rows
                htZoneMapping(NullToString(dr("external_id"), "")) = NullToInteger(dr("id"), -1)
            Next
        End If


        'Groups Areas
        'Zones Groups
        iRequestCounter = 1
        bMoreData = True
        While bMoreData
            Dim htZoneGroups As Hashtable = Nothing
            Dim bGroupsStatus As Boolean = True
            htZoneGroups = GetZonesGroups(logon, bPartial, bMoreData, iRequestCounter, bGroupsStatus)
            If Not bGroupsStatus Then
                bRet = False
            End If

            iRequestCounter += 1

            Dim lGroupsTemp As List(Of BaseData) = Nothing

            If Not htZoneGroups Is Nothing Then
                lGroupsTemp = New List(Of BaseData)
                If htZoneGroups.Count > 0 Then
                    For Each de As DictionaryEntry In htZoneGroups
                        'Map First
                        Dim bdGroup As BaseData = MapGroupsAreas(CType(de.Value, XElement), CInt(de.Key))
                        If Not bdGroup Is Nothing Then
                            lGroupsTemp.Add(bdGroup)
                        End If
                    Next
                End If
            Else
                bRet = False
            End If

            If Not bRet Then
                Exit While
            End If

            'Send them for insertion/update
            If Not lGroupsTemp Is Nothing Then
                If lGroupsTemp.Count > 0 Then

                    For Each lg As BaseData In lGroupsTemp
                        'Create a new Group object (not GroupZone)
                        Dim bd As New BaseData
                        bd.external_id = lg.external_id

                        'Add them to the list of group objects for deletion
                        lGroups.Add(bd)
                    Next

                    'Raise the event with the data
                    RaiseGroupsUpdated(lGroupsTemp)
                End If
            End If


            If Not htZoneGroups Is Nothing Then
                'Map groups zones and send events
                Dim lgz As List(Of BaseData) = Nothing
                If htZoneGroups.Count > 0 Then
                    lgz = New List(Of BaseData)
                    Try
                        conn = g_dbConn.CreateDbConnection()
                        conn.Open()
                        For Each de As DictionaryEntry In htZoneGroups
                            'AREAS_
                            Dim iGroupID As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & "AREAS_" & CStr(de.Key), "groups", "external_id", 1, False, conn, Nothing, False)
                            Dim lgrTemp As List(Of BaseData) = MapGroupsZones(CType(de.Value, XElement), iGroupID, conn, htZoneMapping)
                            If Not lgrTemp Is Nothing Then
                                'Save all the group_zones for deletion lookup
                                lgz.AddRange(lgrTemp)
                            End If
                        Next

                        If Not lgz Is Nothing Then
                            If lgz.Count > 0 Then
                                For Each LG As BaseData In lgz
                                    Dim bd As New BaseData
                                    bd.external_id = LG.external_id

                                    'Add them to the list of group zones objects for deletion
                                    lGroupsZones.Add(bd)
                                Next

                                RaiseGroupsZonesUpdated(lgz)
                            End If
                        End If
                    Catch ex As Exception
                        bRet = False
                        RaiseLoggedEvent("Failed to update Groups: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
                        Exit While
                    Finally
                        If Not conn Is Nothing Then
                            If conn.State = ConnectionState.Open Then
                                conn.Close()
                            End If
                            conn.Dispose()
                            conn = Nothing
                        End If

                    End Try
                End If
            Else
                bRet = False
                Exit While
            End If


        End While


        ' Removals run only when every phase succeeded, so one failed page means no groups, group
        ' readers or group zones are removed.
        If bRet Then
            If Not lGroups Is Nothing Then

                'Mark the groups not in our HashMap of groups for deletion
                lGroupsDeleted = GetDeletedRecords("groups", lGroups, True, Nothing)
                If lGroupsDeleted.Count > 0 Then
                    RaiseGroupsRemoved(lGroupsDeleted)
                End If
            End If


            If Not lGroupsReaders Is Nothing Then
                'Mark the groups readers not in our list for deletion
                lGroupsReadersDeleted = GetDeletedRecords("groups_readers", lGroupsReaders, True, Nothing)
                If lGroupsReadersDeleted.Count > 0 Then
                    RaiseGroupsReadersRemoved(lGroupsReadersDeleted)
                End If
            End If

            If Not lGroupsZones Is Nothing Then
                'Mark the groups zones not in our list for deletion
                lGroupsZonesDeleted = GetDeletedRecords("groups_zones", lGroupsZones, True, Nothing)
                If lGroupsZonesDeleted.Count > 0 Then
                    RaiseGroupsZonesRemoved(lGroupsZonesDeleted)
                End If
            End If
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Pages through users. For each page it raises users, then badges and group links, then
    ''' pictures. Users come first because MapBadges and MapGroupsUsers need each user's local ID
    ''' and the status text MapUser wrote into external_data, both read back from the users table. A
    ''' full sync checks users, badges, group links and pictures for removal; a partial sync checks
    ''' only the badges and group links of users touched in this run.
    ''' </summary>
    Private Function UpdateUsersBadgesGroupsUsersPictures(logon As Logon, bPartial As Boolean) As Boolean
        Dim bRet As Boolean = True

        Dim lUsers As List(Of BaseData) = Nothing
        Dim lUsersDeleted As List(Of BaseData) = Nothing

        Dim lBadges As List(Of BaseData) = Nothing
        Dim lBadgesDeleted As List(Of BaseData) = Nothing

        Dim lGroupsUsers As List(Of BaseData) = Nothing
        Dim lGroupsUsersDeleted As List(Of BaseData) = Nothing

        Dim lPictures As List(Of BaseData) = Nothing
        Dim lPicsDeleted As List(Of BaseData) = Nothing

        Dim bMoreData As Boolean = True
        Dim iRequestCounter As Integer = 1

        ' Local copy that MapUser advances; in partial mode it also moves the next FindRecords
        ' search forward.
        Dim dtUserLastModification As DateTime = m_dtUserModifiedAt
        While bMoreData
            Dim status As Boolean = True
            Dim htUsers As Hashtable = GetUsers(logon, bPartial, bMoreData, iRequestCounter, dtUserLastModification, status)
            If Not status Then
                bRet = False
            End If


            iRequestCounter += 1

            If Not htUsers Is Nothing Then
                If htUsers.Count > 0 Then
                    'Map Users
                    Dim ltUsers As New List(Of BaseData)
                    For Each de As DictionaryEntry In htUsers
                        'Map First
                        Dim bdUser As BaseData = MapUser(CType(de.Value, XElement), CInt(de.Key), dtUserLastModification)
                        If Not bdUser Is Nothing Then
                            ltUsers.Add(bdUser)
                        End If
                    Next

                    'Send them for insertion/update
                    If ltUsers.Count > 0 Then
                        RaiseUsersUpdated(ltUsers, Nothing)

                        If lUsers Is Nothing Then
                            lUsers = New List(Of BaseData)
                        End If

                        ' Only external IDs are kept across pages for the removal checks.
                        For Each u As UserData In ltUsers
                            Dim bd As New BaseData
                            bd.external_id = u.external_id

                            lUsers.Add(bd)
                        Next
                        ltUsers.Clear()
                    End If


                    'Map Badges
                    Dim ltBadges As New List(Of BaseData)
                    Dim ltGroupsUsers As New List(Of BaseData)

                    'Let's enumerate and parse our XElements
                    Dim conn As Common.DbConnection = Nothing
                    Try
                        conn = g_dbConn.CreateDbConnection()
                        conn.Open()

                        For Each de As DictionaryEntry In htUsers
                            Dim iUserID As Integer = -1
                            Dim sExternalUserData As String = ""
                            Dim sUserErr As String = ""
                            ' Read back after RaiseUsersUpdated. A user not found leaves ID -1 and
                            ' empty status text, and that user's badges and group links are still
                            ' mapped.
                            Dim sSQLUser As String = "SELECT id, external_data FROM users WHERE external_id=@user AND deleted_at IS NULL"
                            Dim paramsUser As New List(Of Common.DbParameter)
                            paramsUser.Add(g_dbConn.NewDbParameter("user", DbType.String, GetExternalIDPrefix() & CStr(de.Key)))
                            Dim dtUser As DataTable = g_dbConn.GetDataTableBySQL(sSQLUser, paramsUser, conn, Nothing, sUserErr)
                            If Not dtUser Is Nothing AndAlso dtUser.Rows.Count > 0 Then
                                iUserID = modGeneral.NullToInteger(dtUser.Rows(0).Item("id"), -1)
                                sExternalUserData = modGeneral.NullToString(dtUser.Rows(0).Item("external_data"), "")
                            End If

                            'Map Badges
                            Dim ltBadgesTemp As List(Of BaseData) = MapBadges(CType(de.Value, XElement), CInt(de.Key), iUserID, sExternalUserData)
                            If Not ltBadgesTemp Is Nothing Then
                                ltBadges.AddRange(ltBadgesTemp)
                            End If

                            'Map Groups
                            Dim ltGroupsUsersTemp As List(Of BaseData) = MapGroupsUsers(CType(de.Value, XElement), CInt(de.Key), iUserID, conn)
                            If Not ltGroupsUsersTemp Is Nothing Then
                                ltGroupsUsers.AddRange(ltGroupsUsersTemp)
                            End If
                        Next
                    Catch ex As Exception
                        ' A failure here fails the sync, but the badges and links mapped before it
                        ' are still raised.
                        bRet = False
                        RaiseLoggedEvent("Failed to update Badges and Groups Users: " & ex.Message, LOG_TYPE.ERROR)
                    Finally
                        If Not conn Is Nothing Then
                            If conn.State = ConnectionState.Open Then
                                conn.Close()
                            End If
                            conn.Dispose()
                            conn = Nothing
                        End If

                    End Try

                    If ltBadges.Count > 0 Then
                        RaiseBadgesUpdated(ltBadges)

                        If lBadges Is Nothing Then
                            lBadges = New List(Of BaseData)
                        End If

                        For Each b As BaseData In ltBadges
                            Dim bd As New BaseData
                            bd.external_id = b.external_id
                            lBadges.Add(bd)
                        Next
                    End If

                    If ltGroupsUsers.Count > 0 Then
                        RaiseGroupsUsersUpdated(ltGroupsUsers)

                        If lGroupsUsers Is Nothing Then
                            lGroupsUsers = New List(Of BaseData)
                        End If

                        For Each GroupUser As BaseData In ltGroupsUsers
                            Dim bd As New BaseData
                            bd.external_id = GroupUser.external_id
                            lGroupsUsers.Add(bd)
                        Next
                    End If


                    'Map Pics
                    Dim imagedata As CImageData = Nothing


                    Dim ltPics As New List(Of BaseData)
                    ' Pictures take one service call per user on the page, made only for users
                    ' with an image ID in range.
                    For Each de As DictionaryEntry In htUsers
                        imagedata = GetPictures(logon, CType(de.Value, XElement))

                        If Not imagedata Is Nothing Then
                            Dim pd As BaseData = MapPictures(imagedata, CInt(de.Key))

                            If Not pd Is Nothing Then

                                ltPics.Add(pd)
                            End If
                        End If
                    Next

                    If ltPics.Count > 0 Then
                        ' Send them for insertion/update
                        RaisePicturesUpdated(ltPics)
                        'Save all the pictures for deletion lookup
                        If lPictures Is Nothing Then
                            lPictures = New List(Of BaseData)
                        End If
                        For Each dbp As BaseData In ltPics
                            Dim dr As New BaseData
                            dr.external_id = dbp.external_id
                            lPictures.Add(dr)
                        Next
                    End If
                End If
            Else
                ' A Nothing page ends paging and blocks every removal check below.
                bRet = False
                'End if result False from getusers call
                Exit While
            End If
        End While


        ' Users are not removed on a partial sync, since a partial download returns only changed
        ' users.
        If Not lUsers Is Nothing Then
            If bRet AndAlso Not bPartial Then
                'Find Deleted Records
                lUsersDeleted = GetDeletedRecords("users", lUsers, True, Nothing)
                If lUsersDeleted.Count > 0 Then
                    RaiseUsersRemoved(lUsersDeleted)
                End If
            End If
        End If

        If Not lBadges Is Nothing Then
            'Check success of function
            If bRet Then
                If bPartial Then
                    ' Partial mode compares only against users updated in this run, so badges of
                    ' untouched users are kept.
                    lBadgesDeleted = GetDeletedBadgesForPartialSync(lUsers, lBadges, Nothing)
                Else
                    'Mark for deletion in the event that it gets set up
                    'Or clean up the dead space
                    lBadgesDeleted = GetDeletedRecords("badges", lBadges, True, Nothing)
                End If

                If Not lBadgesDeleted Is Nothing Then
                    If lBadgesDeleted.Count > 0 Then
                        RaiseBadgesRemoved(lBadgesDeleted)
                    End If
                End If
            End If
        End If

        If Not lGroupsUsers Is Nothing Then
            If bRet Then
                If bPartial Then
                    lGroupsUsersDeleted = GetDeletedGroupsUsersForPartialSync(lUsers, lGroupsUsers, Nothing)
                Else
                    lGroupsUsersDeleted = GetDeletedRecords("groups_users", lGroupsUsers, True, Nothing)
                End If

                If lGroupsUsersDeleted.Count > 0 Then
                    RaiseGroupsUsersRemoved(lGroupsUsersDeleted)
                End If
            End If
        End If

        If Not lPictures Is Nothing Then
            'Check success of function
            If bRet AndAlso Not bPartial Then
                lPicsDeleted = GetDeletedRecords("pictures", lPictures, True, Nothing)
                If lPicsDeleted.Count > 0 Then
                    RaisePicturesRemoved(lPicsDeleted)
                End If
            End If
        End If

        ' Stored in m_htSettings and raised as a state change, so the next run's SetSettings
        ' restores it.
        If dtUserLastModification > m_dtUserModifiedAt Then
            m_dtUserModifiedAt = dtUserLastModification
            m_htSettings("user_modified_at") = m_dtUserModifiedAt
            RaiseTableStateChangedFromDataManager("user_modified_at", m_dtUserModifiedAt)
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Pages through doors. Each page raises two readers per door first, then the doors, whose
    ''' mapping looks up those readers and the zones by external ID. Reader and door IDs are
    ''' collected across pages, and missing ones are removed only when every page succeeded.
    ''' </summary>
    Private Function UpdateDoorsAndReaders(logon As Logon, bPartial As Boolean) As Boolean
        Dim bRet As Boolean = True

        Dim lReaders As New List(Of BaseData)
        Dim lReadersDeleted As List(Of BaseData) = Nothing

        Dim lDoors As New List(Of BaseData)
        Dim lDoorsDeleted As List(Of BaseData) = Nothing

        Dim conn As Common.DbConnection = Nothing

        Dim ht As Hashtable = Nothing

        Dim bMoreData As Boolean = True
        Dim iRequestCounter As Integer = 1

        Dim dtDoorLastModification As DateTime = m_dtLastDoorModification

        While bMoreData
            Dim status As Boolean = True
            ht = GetDoors(logon, bPartial, bMoreData, iRequestCounter, dtDoorLastModification, status)
            If Not status Then
                bRet = False
            End If

            iRequestCounter += 1

            Dim lTemp As List(Of BaseData) = Nothing

            If Not ht Is Nothing Then
                If ht.Count > 0 Then
                    lTemp = New List(Of BaseData)
                    For Each de As DictionaryEntry In ht
                        'Map First
                        Dim lbdTemp As List(Of BaseData) = MapReaders(CType(de.Value, XElement), CInt(de.Key))
                        If Not lbdTemp Is Nothing Then
                            lTemp.AddRange(lbdTemp)
                        End If
                    Next
                End If

            Else
                bRet = False
                Exit While
            End If

            'Send them for insertion/update
            If Not lTemp Is Nothing Then
                For Each bdr As BaseData In lTemp
                    Dim bd As New BaseData
                    bd.external_id = bdr.external_id

                    'Add them to the list of readers for deletion
                    lReaders.Add(bd)
                Next

                If lTemp.Count > 0 Then
                    RaiseReadersUpdated(lTemp)
                End If
            End If

            Dim lDoortemp As List(Of BaseData) = Nothing
            If Not ht Is Nothing Then
                If ht.Count > 0 Then
                    lDoortemp = New List(Of BaseData)
                    Try
                        conn = g_dbConn.CreateDbConnection()
                        conn.Open()
                        For Each de As DictionaryEntry In ht
                            Dim bd As BaseData = MapDoors(CType(de.Value, XElement), CInt(de.Key), conn)
                            If Not bd Is Nothing Then
                                lDoortemp.Add(bd)
                            End If
                        Next
                    Catch ex As Exception
                        bRet = False
                        RaiseLoggedEvent("Failed to update readers: " & ex.Message, LOG_TYPE.ERROR)
                    Finally
                        If Not conn Is Nothing Then
                            If conn.State = ConnectionState.Open Then
                                conn.Close()
                            End If
                            conn.Dispose()
                            conn = Nothing
                        End If

                    End Try
                End If

            Else
                bRet = False
                Exit While
            End If

            'Send them for insertion/update
            If Not lDoortemp Is Nothing Then
                For Each bdr As BaseData In lDoortemp
                    Dim bd As New BaseData
                    bd.external_id = bdr.external_id

                    'Add them to the list of doors for deletion
                    lDoors.Add(bd)
                Next

                If lDoortemp.Count > 0 Then
                    RaiseDoorsUpdated(lDoortemp)
                End If
            End If

        End While


        If bRet Then
            'Find Deleted Records
            lReadersDeleted = GetDeletedRecords("readers", lReaders, True, Nothing)
            If lReadersDeleted.Count > 0 Then
                RaiseReadersRemoved(lReadersDeleted)
            End If

            lDoorsDeleted = GetDeletedRecords("doors", lDoors, True, Nothing)
            If lDoorsDeleted.Count > 0 Then
                RaiseDoorsRemoved(lDoorsDeleted)
            End If
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Sends a local activity to the server as a SOAP event record. It gathers the user's server ID
    ''' and one group. The event type comes from the door's zones for a badge activity and from the
    ''' configured reader for a muster activity. It then builds the XML and calls AddRecord. Nothing
    ''' is sent when no event type could be chosen, and the result is then SEND_FAILED.
    ''' </summary>
    Public Overloads Overrides Function AddActivity(obj As ActivityData, sender As Object, ByRef sErr As String, Optional conn As Common.DbConnection = Nothing, Optional trans As Common.DbTransaction = Nothing) As modXPEModelDataTypes.ACTIVITY_RESULT
        Dim arRet As modXPEModelDataTypes.ACTIVITY_RESULT = modXPEModelDataTypes.ACTIVITY_RESULT.SEND_FAILED

        Dim iCode As Integer = -1

        Dim sSQLUserData As String
        ' The LEFT JOINs find the user even without groups, and LIMIT 1 picks a single group link
        ' when there are several.
        sSQLUserData = "SELECT u.external_id as user_id, u.external_data_2 as site_id, g.external_id as group_id, g.name as group_name " &
                       "FROM users u " &
                       "LEFT JOIN groups_users gu ON gu.user_id = u.id AND gu.deleted_at IS NULL " &
                       "LEFT JOIN groups g ON g.id = gu.group_id AND g.deleted_at IS NULL " &
                       "WHERE u.id=" & obj.user_id & " LIMIT 1 "
        ' A failed query returns DB_FAIL before anything is sent.
        Dim dtUserData As DataTable = g_dbConn.GetDataTableBySQL(sSQLUserData, conn, trans, sErr)
        If dtUserData Is Nothing Then
            Return modXPEModelDataTypes.ACTIVITY_RESULT.DB_FAIL
        End If

        Dim sUserID As String = ""
        Dim sUserName As String = ""
        Dim ictrlID As Integer = -1

        'Retrieve from DataTable here


        Dim sDoor As String = ""
        Dim sDoorName As String = ""
        Dim sReaderName As String = ""

        Dim sGroupID As String = ""
        Dim sGroupName As String = ""


        sUserName = obj.user_name
        If dtUserData.Rows.Count > 0 Then
            sUserID = RemoveDMPrefix(NullToString(dtUserData.Rows(0).Item("user_id"), ""))
            sGroupID = RemoveDMPrefix(NullToString(dtUserData.Rows(0).Item("group_id"), ""))
            sGroupName = NullToString(dtUserData.Rows(0).Item("group_name"), "")
        Else
            ' Users not found locally are sent as ID 0 with a placeholder name rather than
            ' dropped.
            sUserName = "User Unknown"
            sUserID = "0"
            sGroupID = "0"
        End If

        If String.IsNullOrEmpty(sGroupID) Then
            sGroupID = "0"
        Else
            ' Area group IDs are stored as "AREAS_7", so removing the prefix sends the server ID
            ' 7.
            sGroupID = sGroupID.Replace("AREAS_", "")
        End If
        If String.IsNullOrEmpty(sGroupName) Then
            sGroupName = "Unknown"
        End If

        ' The local name of the activity's reader, appended later to the reader name as " USING
        ' <name>".
        Dim sCredentialType As String = g_dbConn.GetFieldFromID(obj.reader_id, "readers", "name", "", conn, trans, "id", "", True)

        If Not String.IsNullOrEmpty(sUserID) Then
            If TypeOf obj Is BadgeActivityData Then
                'Get data for the door and the readers within the door
                Dim sSQLDoorData As String
                sSQLDoorData = "SELECT d.id, d.name, d.external_id, d.external_data_2, d.zone_2_id, d.zone_1_id, d.external_data, d.external_data_2, " &
                             "rIN.name as reader_in, rOUT.name as reader_out " &
                             "FROM doors d " &
                             "LEFT JOIN readers rIN ON rIN.id = d.external_entry_reader_id " &
                             "LEFT JOIN readers rOUT ON rOUT.id = d.external_exit_reader_id " &
                             "WHERE d.external_id IS NOT NULL AND d.id=" & obj.door_id

                Dim dtDoorData As DataTable = g_dbConn.GetDataTableBySQL(sSQLDoorData, conn, trans, sErr)
                If dtDoorData Is Nothing Then
                    Return modXPEModelDataTypes.ACTIVITY_RESULT.DB_FAIL
                Else
                    If dtDoorData.Rows.Count > 0 Then
                        'Door ID found
                        sDoor = RemoveDMPrefix(NullToString(dtDoorData.Rows(0).Item("external_id"), ""))
                        ' external_data holds the door's ControllerID and external_data_2 its
                        ' SiteID, both copied by MapDoors; the second is sent as the event's
                        ' SiteID.
                        sDoorName = NullToString(dtDoorData.Rows(0).Item("external_data"), "")
                        ictrlID = NullToInteger(dtDoorData.Rows(0).Item("external_data_2"), -1)

                        ' Direction comes from comparing the door's zone_2 (the inside area in
                        ' MapDoors) with the activity's zones. zone_end equal to zone_2 means
                        ' entry (799, entry reader); zone_start equal to zone_2 means exit (800,
                        ' exit reader). If neither matches, a granted activity keeps code -1 and
                        ' is not sent.
                        If obj.entry_granted Then
                            If NullToInteger(dtDoorData.Rows(0).Item("zone_2_id"), -1) = obj.zone_end_id Then
                                'Entering
                                iCode = AccessGrantedEntry

                                sReaderName = NullToString(dtDoorData.Rows(0).Item("reader_in"), "")
                            ElseIf NullToInteger(dtDoorData.Rows(0).Item("zone_2_id"), -1) = obj.zone_start_id Then
                                'Exiting
                                iCode = AccessGrantedExit

                                sReaderName = NullToString(dtDoorData.Rows(0).Item("reader_out"), "")
                            End If
                        Else
                            'Access denied - use the zones normally
                            iCode = AccessDenied

                            ' Denied activities use code 783 on every path; the zones only choose
                            ' which reader name goes with it.
                            If NullToInteger(dtDoorData.Rows(0).Item("zone_2_id"), -1) = obj.zone_end_id Then
                                'Entering
                                sReaderName = NullToString(dtDoorData.Rows(0).Item("reader_in"), "")
                            ElseIf NullToInteger(dtDoorData.Rows(0).Item("zone_2_id"), -1) = obj.zone_start_id Then
                                'exiting
                                sReaderName = NullToString(dtDoorData.Rows(0).Item("reader_out"), "")
                            End If
                        End If

                        If sCredentialType <> "" Then
                            sReaderName = sReaderName & " USING " & sCredentialType
                        End If

                    Else
                        sErr = "No door found with ID: " & obj.door_id
                        Return modXPEModelDataTypes.ACTIVITY_RESULT.BAD_DATA
                    End If 'Door data pulled back
                End If 'datatable is nothing.
            ElseIf TypeOf obj Is MusterActivityData Then
                'If Type is Muster then check_in and check_out are in our activity data
                Dim reader As ReaderData = getExternalMusterReaderId(obj, conn, trans, sErr)

                ' Muster scans are sent as granted entries at the configured reader. The door ID
                ' is the reader ID without its suffix, so a reader whose unprefixed ID is
                ' "42_Entry" or "42_Exit" is sent as door 42.
                If Not reader Is Nothing Then
                    iCode = AccessGrantedEntry
                    sReaderName = reader.name
                    sDoor = RemoveDMPrefix(reader.external_id)
                    'Protege WX needs to pair entry and exit readers for credential
                    'input
                    sDoor = sDoor.Replace("_Entry", "")
                    sDoor = sDoor.Replace("_Exit", "")
                    sDoorName = reader.external_data
                    ' A non-numeric site value leaves ictrlID at 0, because TryParse writes 0 when
                    ' it fails.
                    Int32.TryParse(reader.external_data_2, ictrlID)
                Else
                    sErr = "No External Reader set.  Not sending muster scan.  Id=" & obj.id
                    Return modXPEModelDataTypes.ACTIVITY_RESULT.BAD_DATA
                End If

            End If
        End If

        If iCode > -1 Then
            Dim bRet As Boolean = False
            Dim iNewID As Integer = -1
            Dim iErrorCode As Integer = -1
            Dim logon As Logon = CreateLogon()

            ' The timestamp goes back to local time, the reverse of cEventData's conversion to
            ' UTC. The door's controller value fills ControllerID, the reader name fills
            ' RecordName2 and ictrlID fills SiteID.
            Dim sEventXML As String = BuildXMLString(sDoorName, obj.timestamp.ToLocalTime, iCode, sUserID, sUserName, sDoor, sReaderName, sGroupID, sGroupName, ictrlID)

            If m_bDebugPrintXML Then
                RaiseLoggedEvent("Adding Activity. Site ID=" & ictrlID & ": " & vbNewLine & sEventXML, LOG_TYPE.ERROR)
            End If

            Try
                ' ictrlID is also the site argument of AddRecord, and iNewID receives the new
                ' event's ID.
                bRet = ServiceInstance().AddRecord(logon, TABLEIDS.SOAP_EVENT, ictrlID, sEventXML, iNewID, iErrorCode, sErr)
            Catch ex As Exception
                sErr = ex.Message
                arRet = modXPEModelDataTypes.ACTIVITY_RESULT.CONFIG_FAIL
            End Try


            ' A False result gives SEND_FAILED, with the service error text and the code's text in
            ' sErr.
            If Not bRet Then
                arRet = modXPEModelDataTypes.ACTIVITY_RESULT.SEND_FAILED
                sErr = "Failed to Add Event: " & sErr & vbNewLine & "Error Code: " & GetErrorTextFromCode(iErrorCode)
            Else
                arRet = modXPEModelDataTypes.ACTIVITY_RESULT.SUCCESS
                RaiseLoggedEvent("Successfully added Event. New Event ID- " & iNewID, LOG_TYPE.DEBUG)
            End If
        End If


        Return arRet
    End Function

    ''' <summary>
    ''' Fills the SOAPEventData template: SiteID, ControllerID, the time as yyyy-MM-ddTHH:mm:ss, the
    ''' event type, then user, door and access level as ID and name pairs in RecordIndex1 to 3. The
    ''' fourth pair is fixed. Names are escaped only when m_bEscapeSpecialChars is set, and IDs are
    ''' never escaped.
    ''' </summary>
    Private Function BuildXMLString(sControllerID As String, dtEventDateTime As DateTime, iCode As Integer, sUser As String, sUserName As String, sDoor As String, sDoorName As String, sAccessLevel As String, sAccessLevelName As String, iSiteID As Integer) As String
        Dim sXML As String = "<SOAPEventData>" & vbNewLine &
                             "<SiteID>{0}</SiteID>" & vbNewLine &
                             "<ControllerID>{1}</ControllerID>" & vbNewLine &
                             "<EventDateTime>{2}</EventDateTime>" & vbNewLine &
                             "<EventTypeID>{3}</EventTypeID>" & vbNewLine &
                             "<RecordIndex1>{4}</RecordIndex1>" & vbNewLine &
                             "<RecordName1>{5}</RecordName1>" & vbNewLine &
                             "<RecordIndex2>{6}</RecordIndex2>" & vbNewLine &
                             "<RecordName2>{7}</RecordName2>" & vbNewLine &
                             "<RecordIndex3>{8}</RecordIndex3>" & vbNewLine &
                             "<RecordName3>{9}</RecordName3>" & vbNewLine &
                             "<RecordIndex4>0</RecordIndex4>" & vbNewLine &
                             "<RecordName4>Card Input</RecordName4>" & vbNewLine &
                             "</SOAPEventData>"

        Dim sRet As String
        If m_bEscapeSpecialChars Then
            sRet = String.Format(sXML, iSiteID, sControllerID, Format(dtEventDateTime, "yyyy-MM-ddTHH:mm:ss"), iCode, sUser, EscapeXMLData(sUserName), sDoor, EscapeXMLData(sDoorName), sAccessLevel, EscapeXMLData(sAccessLevelName))
        Else
            sRet = String.Format(sXML, iSiteID, sControllerID, Format(dtEventDateTime, "yyyy-MM-ddTHH:mm:ss"), iCode, sUser, sUserName, sDoor, sDoorName, sAccessLevel, sAccessLevelName)
        End If

        Return sRet

    End Function

    ''' <summary>
    ''' Replaces the five XML special characters with entities. The ampersand must be replaced first
    ''' so the ampersands of entities added later are not escaped again: "A&amp;B&lt;C" becomes
    ''' "A&amp;amp;B&amp;lt;C".
    ''' </summary>
    Private Function EscapeXMLData(sData As String) As String
        sData = sData.Replace("&", "&amp;")
        sData = sData.Replace("<", "&lt;")
        sData = sData.Replace(">", "&gt;")
        sData = sData.Replace("""", "&quot;")
        sData = sData.Replace("'", "&apos;")

        Return sData
    End Function

    ''' <summary>
    ''' Finds badges to remove after a partial sync: live badges of the users updated in this run
    ''' whose external ID is not among the badges just downloaded, compared in prefixed form. When
    ''' no users are passed or the query fails, it returns an empty list, so nothing is removed. The
    ''' list is returned typed as Object.
    ''' </summary>
    Public Overridable Function GetDeletedBadgesForPartialSync(lstDataUsers As List(Of BaseData), lstDataBadges As List(Of BaseData),
                                                      Optional conn As Common.DbConnection = Nothing) As Object
        Dim lstDeleted As New List(Of BaseData)
        Dim sErr1 As String = ""
        Dim sExtIDs As String = ""

        'Get a list of user we updated in this sync

        For Each ud As BaseData In lstDataUsers
            ' Quotes inside an ID are doubled so each ID stays one SQL string literal; for example
            ' ab'c becomes 'ab''c'.
            sExtIDs = sExtIDs & "'" & Replace(GetExternalIDPrefix() & ud.external_id, "'", "''") & "',"
        Next

        If Not String.IsNullOrEmpty(sExtIDs) Then
            sExtIDs = sExtIDs.Trim(","c)

            ' The IDs are joined in their stored, prefixed form into a quoted list, for example
            ' IN ('PX_12','PX_15'). The b.external_id conditions also drop users with no badges
            ' from the LEFT JOIN.
            Dim sSQLDelete As String = "SELECT b.external_id FROM users u LEFT JOIN badges b ON b.user_id = u.id " &
                                       "WHERE u.external_id IN (" & sExtIDs & ") " &
                                       "AND b.deleted_at IS NULL " &
                                       "AND (b.external_id IS NOT NULL AND b.external_id <> '')"


            RaiseLoggedEvent("DB Query for deleted records: " & sSQLDelete, LOG_TYPE.ERROR)

            Dim hsBadges As New HashSet(Of String)
            Dim dtRecords As DataTable = g_dbConn.GetDataTableBySQL(sSQLDelete, conn, Nothing, sErr1)

            If Not dtRecords Is Nothing Then

                'Add the IDs to our hashMap
                For Each ba As BaseData In lstDataBadges
                    If Not ba Is Nothing Then
                        hsBadges.Add(GetExternalIDPrefix() & ba.external_id)
                    End If
                Next

                'Keep those that are not in our hashmap
                For Each Row As DataRow In dtRecords.Rows
                    ' The query already excludes null and empty badge IDs, so CStr always receives
                    ' a value.
                    If Not hsBadges.Contains(CStr(Row("external_id"))) Then
                        Dim bd As New BaseData
                        bd.external_id = CStr(Row("external_id"))
                        lstDeleted.Add(bd)
                    End If

                Next

            Else
                RaiseLoggedEvent("Failed to get deleted badges: " & sErr1, LOG_TYPE.ERROR)
            End If
        End If

        Return lstDeleted
    End Function

    ''' <summary>
    ''' Same scheme as the badge version, for group links: live groups_users rows of the updated
    ''' users whose external ID is not among the links just downloaded. A user removed from one
    ''' access level loses only that link.
    ''' </summary>
    Public Overridable Function GetDeletedGroupsUsersForPartialSync(lstDataUsers As List(Of BaseData), lstDataGroupsUsers As List(Of BaseData),
                                                      Optional conn As Common.DbConnection = Nothing) As Object
        Dim lstDeleted As New List(Of BaseData)
        Dim sErr1 As String = ""
        Dim sExtIDs As String = ""

        'Get a list of user we updated in this sync

        For Each ud As BaseData In lstDataUsers
            sExtIDs = sExtIDs & "'" & Replace(GetExternalIDPrefix() & ud.external_id, "'", "''") & "',"
        Next

        If Not String.IsNullOrEmpty(sExtIDs) Then
            sExtIDs = sExtIDs.Trim(","c)

            Dim sSQLDelete As String = "SELECT gu.external_id FROM groups_users gu LEFT JOIN users u ON u.id = gu.user_id " &
                                       "WHERE u.external_id IN (" & sExtIDs & ") " &
                                       "AND gu.deleted_at IS NULL"


            RaiseLoggedEvent("DB Query for deleted records: " & sSQLDelete, LOG_TYPE.ERROR)

            Dim hsGroupsUsers As New HashSet(Of String)
            Dim dtRecords As DataTable = g_dbConn.GetDataTableBySQL(sSQLDelete, conn, Nothing, sErr1)

            If Not dtRecords Is Nothing Then

                'Add the IDs to our hashMap
                For Each DBA As BaseData In lstDataGroupsUsers
                    If Not DBA Is Nothing Then
                        hsGroupsUsers.Add(GetExternalIDPrefix() & DBA.external_id)
                    End If
                Next

                'Keep those that are not in our hashmap
                For Each Row As DataRow In dtRecords.Rows
                    If Not hsGroupsUsers.Contains(CStr(Row("external_id"))) Then
                        Dim bd As New BaseData
                        bd.external_id = CStr(Row("external_id"))
                        lstDeleted.Add(bd)
                    End If

                Next

            Else
                RaiseLoggedEvent("Failed to get deleted badges: " & sErr1, LOG_TYPE.ERROR)
            End If
        End If

        Return lstDeleted
    End Function


End Class
