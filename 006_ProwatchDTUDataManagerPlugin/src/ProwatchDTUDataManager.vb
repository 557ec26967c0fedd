Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports Honeywell.ProWatch.DataService
Imports HoneywellAccess.ProWatch.PWDataModel.DataContracts
Imports HoneywellAccess.ProWatch.PWCommon
Imports System.IO
Imports Honeywell.ProWatch.Audit.DataModels
Imports System.Text
Imports Microsoft.AspNetCore.SignalR.Client
Imports System.Collections.Concurrent
Imports Ralvaria.Utilities

''' <summary>
''' Members used here but not declared in this class, such as m_htSettings, m_bPullOccupancy,
''' m_bActivitiesFromDM, m_bEnableMSMQ, m_iDefaultOutsideZoneIDForOccupancy, the Raise* methods and
''' GetDeletedRecords, come from cBaseDataManager or from shared modules. The methods below are
''' written around that shared state.
''' </summary>
Public Class ProwatchDTUDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' Host name or IP shared by three URLs: the WCF DTU endpoint built in
    ''' CreateServerInformationClient and the two SignalR hub URLs built in the Start*Subscription
    ''' methods. Changing it therefore moves all three connections together.
    ''' </summary>
    Private m_sServerIP As String = "localhost"
    ''' <summary>
    ''' Port of the WCF endpoint only. The two SignalR hubs have their own port fields below and do
    ''' not use this one.
    ''' </summary>
    Private m_sServerPort As String = "8732"
    ''' <summary>
    ''' SignalR events hub port. Unlike the earlier options, SetSettings puts this back to "8735"
    ''' whenever the key is missing, so a later settings load without the key reverts it.
    ''' </summary>
    Private m_sSignalREventsPort As String = "8735"
    Private m_sSignalRDataChangePort As String = "8736"
    Private m_bSignalREventsHttps As Boolean = False
    Private m_bSignalRDataChangeHttps As Boolean = False
    ''' <summary>
    ''' When False, StartSignalREventSubscription returns at once, so PwEvent software events never
    ''' arrive and only audit-log data changes can feed the queue.
    ''' </summary>
    Private m_bSignalREventsEnabled As Boolean = True
    ''' <summary>
    ''' When False, no audit-log data change subscription is opened, so cardholder, badge and
    ''' picture edits made in the service reach the local tables only through scheduled full or
    ''' partial syncs.
    ''' </summary>
    Private m_bSignalRDataChangesEnabled As Boolean = True
    Private m_sSignalRDataChangeUserName As String = ""
    ''' <summary>
    ''' User and workstation passed to the ProwatchEventSubscription constructor along with the hub
    ''' URL.
    ''' </summary>
    Private m_sSignalREventsUser As String = ""
    Private m_sSignalREventsWorkstation As String = ""
    ''' <summary>
    ''' Passed to the events subscription constructor as its trace flag. m_bTraceSignalRDataChange
    ''' is the matching flag for the data change subscription.
    ''' </summary>
    Private m_bTraceSignalREvents As Boolean = False
    Private m_bTraceSignalRDataChange As Boolean = False
    ''' <summary>
    ''' Login and password become the WCF ClientCredentials user name and password each time a new
    ''' service client is built.
    ''' </summary>
    Private m_sLogin As String = ""
    Private m_sPassword As String = ""
    ''' <summary>
    ''' Each of these two flags adds one filter in BuildPWFilterList: badge status description
    ''' "Active" and card status Active respectively.
    ''' </summary>
    Private m_bOnlyActiveBadges As Boolean = False
    Private m_bOnlyActiveCards As Boolean = False
    ''' <summary>
    ''' Comma-separated company descriptions read by the full user sync, which may add one
    ''' CardCompanyDesc filter per query pass. An empty value splits to a single empty entry.
    ''' </summary>
    Private m_sCompanyCodesFilter As String = ""
    Private m_sClearanceCodesUserFilter As String = ""
    ''' <summary>
    ''' Prefix used for exclusion. Cards whose number starts with it are always skipped. A whole
    ''' cardholder is skipped only when m_sExcludeBadgeFieldName is also set and that custom field's
    ''' text starts with the prefix.
    ''' </summary>
    Private m_sExcludeBadgeFilter As String = ""
    ''' <summary>
    ''' Area, reader and clearance-code name filters are plain String.Contains tests on the
    ''' description, so they are case-sensitive substring matches. An empty value keeps every
    ''' record.
    ''' </summary>
    Private m_sAreaNameFilter As String = ""
    Private m_sReadersNameFilter As String = ""
    Private m_sClearanceCodesNameFilter As String = ""
    ''' <summary>
    ''' Page size for QueryBadgesPaging in the full user sync. The picture pass uses its own fixed
    ''' page size of 50.
    ''' </summary>
    Private m_iPageSize As Integer = 500
    Private m_customBadgeBlobTypeName As String = ""
    ''' <summary>
    ''' Stops MapSingleProwatchBadge from calling GetBadgePhoto for any badge.
    ''' </summary>
    Private m_bDisablePictures As Boolean = False
    ''' <summary>
    ''' Adds a BadgeLastName StartsWith filter when not empty, so only cardholders whose last name
    ''' begins with this text are pulled.
    ''' </summary>
    Private m_sLastNamefilter As String = ""
    Private m_sExcludeBadgeFieldName As String = ""
    ''' <summary>
    ''' Comma-separated hardware class IDs. When set, UpdateReaders makes one GetLogDevsByHWClass
    ''' call per class instead of a single GetLogicalDevicesAll call.
    ''' </summary>
    Private m_sReaderHardwareClasses As String = ""
    Private m_bUseHTTPS As Boolean = False
    ''' <summary>
    ''' Skips UpdateGroups in both sync chains and stops group-user records being built from card
    ''' clearance codes.
    ''' </summary>
    Private m_bNoGroupsData As Boolean = False
    ''' <summary>
    ''' Maps a source column or PwBadge property name to either a UserData field name or a target
    ''' containing "(UDF", which MapProwatchDTUUser turns into a numbered custom field.
    ''' </summary>
    Private m_htUserCustomFields As New Hashtable
    ''' <summary>
    ''' Event codes, as text, that OnProwatchEvent lets through. The test is List.Contains, so with
    ''' an empty list every incoming event is skipped.
    ''' </summary>
    Private m_lstEventTypes As New List(Of String)
    ''' <summary>
    ''' Makes AddActivity report grants as LOCAL_GRANT instead of HOST_GRANT.
    ''' </summary>
    Private m_bUseLocalGrants As Boolean = False
    ''' <summary>
    ''' When False, UpdateDoors returns True without touching the doors table, so doors must come
    ''' from elsewhere.
    ''' </summary>
    Private m_bUseProwatchDoors As Boolean = True
    ''' <summary>
    ''' Comma-separated local zone ids placed verbatim into an SQL IN (...) clause, which limits
    ''' which zones UpdateOccupancyFromPW asks the service about.
    ''' </summary>
    Private m_sOccupantZones As String = ""
    ''' <summary>
    ''' Device type descriptions (readers.external_data_2) that mark a reader as the secondary
    ''' reader of a door. SetSettings guarantees at least one entry.
    ''' </summary>
    Private m_lstSecondaryReaders As New List(Of String)
    ''' <summary>
    ''' Lets UpdateOccupancyFromPW download cardholders seen in an area but missing locally.
    ''' </summary>
    Private m_bPullUnknownBadges As Boolean = True
    ''' <summary>
    ''' Logs the full logical-device dump from PrintLogDev and PrintAreaLogDev during reader and
    ''' door syncs.
    ''' </summary>
    Private m_bDebugLogDevInfo As Boolean = False
    ''' <summary>
    ''' New zones created by MapProwatchDTUZone are marked as outside zones, neither hazard area nor
    ''' muster point.
    ''' </summary>
    Private m_bAssumeZonesOutside As Boolean = False
    ''' <summary>
    ''' Seconds used for all four WCF binding timeouts. The default of 120 gives TimeSpan(0, 0,
    ''' 120), two minutes.
    ''' </summary>
    Private m_iDTUTimeout As Integer = 120
    ''' <summary>
    ''' Seconds added to the last_changed_sync watermark before querying changed cards. A negative
    ''' value widens the window backwards.
    ''' </summary>
    Private m_dblServerTimeOffset As Double = 0
    ''' <summary>
    ''' Logs each area occupant's fields and every badge not found locally during the occupancy
    ''' pull.
    ''' </summary>
    Private m_bDebugOccupancy As Boolean = False
    ''' <summary>
    ''' Moves photo download out of the per-badge mapping into the separate paged UpdatePictures
    ''' pass run at the end of UpdateTables. SetSettings forces it False when
    ''' m_bFullSyncOnlyExisting is set.
    ''' </summary>
    Private m_bPicturesOutsideUsers As Boolean = False
    ''' <summary>
    ''' Makes the full user sync refresh only cardholders already in the local users table
    ''' (UpdateExistingUsers) instead of paging through every badge.
    ''' </summary>
    Private m_bFullSyncOnlyExisting As Boolean = False
    ''' <summary>
    ''' Replaces paged QueryBadges calls with one unpaged call whose badge IDs are then fetched one
    ''' by one through AddMissingCardholders.
    ''' </summary>
    Private m_bDisablePagination As Boolean = False
    Private m_sLastTimestampFormat As String = "yyyy-MM-dd HH:mm:ss"

    ''' <summary>
    ''' Identifies this manager to the framework as the PROWATCH_DTU type.
    ''' </summary>
    Public Overrides Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE
        Return modDataManagerEnums.DATAMANAGER_TYPE.PROWATCH_DTU
    End Function

    ''' <summary>
    ''' For USERS, returns the reflected PwBadge field names plus the custom field column names
    ''' found on the first badge, fetched as a one-record page. Every other list gets an empty list.
    ''' </summary>
    Public Overrides Function GetTableDataFields(iList As modDataManagerEnums.LISTS) As List(Of String)
        Select Case iList
            Case modDataManagerEnums.LISTS.USERS
                Dim lstFields = modDataManagerTypeHelper.GetFieldsForDataType(GetType(PwDtuServiceReference.PwBadge), True, True)

                Try
                    RaiseLoggedEvent("Grabbing First Badge to get Custom Fields ", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                    Dim lstFilters As New List(Of PwDtuServiceReference.PwFilterBadge)
                    Dim lstSorts As New List(Of PwDtuServiceReference.PwSortBadge)
                    ' Page size 1 on page 1 with no filters or sorts, so only one badge's
                    ' CustomBadgeFields are read. Custom fields that are missing from that badge
                    ' are therefore not listed.
                    Dim result As PwDtuServiceReference.PwStatusQueryBadges = PwDtuServiceClientInstance.QueryBadgesPaging(1, 1, lstFilters.ToArray, lstSorts.ToArray, True)

                    If result.TransStatus = PwDtuServiceReference.PwStatus.pwTransStatus.Success Then
                        ' Any exception from the query or from reading CustomBadgeFields is
                        ' absorbed by the empty Catch below. The caller then still gets the
                        ' reflected PwBadge fields, just without custom columns.
                        If result.Badges IsNot Nothing AndAlso result.Badges.Count() = 0 Then
                            RaiseLoggedEvent("No Badge Records!", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                        Else
                            For Each cf In result.Badges(0).CustomBadgeFields
                                lstFields.Add(cf.ColumnName)
                            Next
                        End If
                    End If
                Catch ex As Exception

                End Try

                Return lstFields
            Case Else
                Return New List(Of String)
        End Select
    End Function

    ''' <summary>
    ''' Base settings load first. For most keys a missing entry keeps the field's current value, but
    ''' the block from full_sync_only_existing onward resets each field to its default when its key
    ''' is absent.
    ''' </summary>
    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As cDb)
        MyBase.SetSettings(ht, dbConn)
        If ht.Contains("server_ip") Then
            m_sServerIP = CStr(ht.Item("server_ip"))
        End If
        If ht.Contains("server_port") Then
            m_sServerPort = CStr(ht("server_port"))
        End If
        If ht.Contains("login") Then
            m_sLogin = CStr(ht.Item("login"))
        End If
        If ht.Contains("password") Then
            m_sPassword = CStr(ht.Item("password"))
        End If
        If ht.Contains("only_active_badges") Then
            m_bOnlyActiveBadges = CBool(ht.Item("only_active_badges"))
        End If
        If ht.Contains("only_active_cards") Then
            m_bOnlyActiveCards = CBool(ht.Item("only_active_cards"))
        End If
        If ht.Contains("company_codes_filter") Then
            m_sCompanyCodesFilter = CStr(ht.Item("company_codes_filter"))
        End If

        If ht.Contains("clearance_codes_user") Then
            m_sClearanceCodesUserFilter = CStr(ht.Item("clearance_codes_user"))
        End If
        If ht.Contains("exclude_badges_starting_with") Then
            m_sExcludeBadgeFilter = CStr(ht.Item("exclude_badges_starting_with"))
        End If

        If ht.Contains("area_name_filter") Then
            m_sAreaNameFilter = CStr(ht.Item("area_name_filter"))
        End If
        If ht.Contains("reader_name_filter") Then
            m_sReadersNameFilter = CStr(ht.Item("reader_name_filter"))
        End If
        If ht.Contains("clearance_code_name_filter") Then
            m_sClearanceCodesNameFilter = CStr(ht.Item("clearance_code_name_filter"))
        End If
        ' CInt and CBool throw on text they cannot convert, and nothing here catches that, so a
        ' malformed value aborts the rest of the settings load.
        If ht.ContainsKey("page_size") Then
            m_iPageSize = CInt(ht("page_size"))
        End If
        If ht.ContainsKey("disable_pictures") Then
            m_bDisablePictures = CBool(ht("disable_pictures"))
        End If
        If ht.ContainsKey("last_name_filter") Then
            m_sLastNamefilter = CStr(ht("last_name_filter"))
        End If
        If ht.ContainsKey("exclude_badge_field_name") Then
            m_sExcludeBadgeFieldName = CStr(ht("exclude_badge_field_name"))
        End If
        If ht.ContainsKey("reader_hardware_classes") Then
            m_sReaderHardwareClasses = CStr(ht("reader_hardware_classes"))
        End If
        If ht.ContainsKey("use_https") Then
            m_bUseHTTPS = CBool(ht("use_https"))
        End If
        If ht.ContainsKey("no_groups_data") Then
            m_bNoGroupsData = CBool(ht("no_groups_data"))
        End If
        If ht.ContainsKey("customFields") Then
            ' The hashtable is stored by reference, not copied. MapProwatchDTUUser clones it
            ' before removing entries so that the stored map is left intact.
            m_htUserCustomFields = CType(ht.Item("customFields"), Hashtable)
        End If
        If ht.ContainsKey("signalr_user") Then
            m_sSignalREventsUser = CStr(ht("signalr_user"))
        End If

        If ht.ContainsKey("signalr_workstation") Then
            m_sSignalREventsWorkstation = CStr(ht("signalr_workstation"))
        End If

        If ht.ContainsKey("use_prowatch_doors") Then
            m_bUseProwatchDoors = CBool(ht("use_prowatch_doors"))
        End If

        If ht.ContainsKey("use_local_grants") Then
            m_bUseLocalGrants = CBool(ht("use_local_grants"))
        End If

        If ht.ContainsKey("pull_unknown_users") Then
            m_bPullUnknownBadges = CBool(ht("pull_unknown_users"))
        End If

        If ht.ContainsKey("debug_logdev_info") Then
            m_bDebugLogDevInfo = CBool(ht("debug_logdev_info"))
        End If

        If ht.ContainsKey("event_types") Then
            ' Entries are kept untrimmed and compared as text with EventCode.ToString, so list
            ' them without spaces. The list is replaced on every call.
            Dim split() As String = ht("event_types").ToString.Split(",")
            m_lstEventTypes.Clear()
            For Each sType In split
                If Not String.IsNullOrWhiteSpace(sType) Then
                    m_lstEventTypes.Add(sType)
                End If
            Next
        End If
        If ht.ContainsKey("occupant_zones") Then
            m_sOccupantZones = CStr(ht("occupant_zones"))
        End If
        If ht.ContainsKey("assume_zones_outside") Then
            m_bAssumeZonesOutside = CBool(ht("assume_zones_outside"))
        End If
        ' This list is separated by semicolons, unlike the comma-separated options, and is only
        ' cleared when the key is present. Without the key, earlier entries are kept.
        If ht.ContainsKey("secondary_reader_names") Then
            m_lstSecondaryReaders.Clear()
            Dim split() As String = ht.Item("secondary_reader_names").Split(";")
            For Each s In split
                If Not String.IsNullOrEmpty(s) Then
                    m_lstSecondaryReaders.Add(s)
                End If
            Next
        End If
        ' Ensures MapProwatchDTUDoor always has at least one device type description to compare
        ' with a reader's external_data_2 when splitting main and secondary readers.
        If m_lstSecondaryReaders.Count = 0 Then
            'Default Secondary Reader if not specified
            m_lstSecondaryReaders.Add("Secondary Reader")
        End If

        If ht.ContainsKey("dtu_timeout") Then
            m_iDTUTimeout = CInt(ht("dtu_timeout"))
        End If
        If ht.ContainsKey("server_time_offset") Then
            m_dblServerTimeOffset = CDbl(ht("server_time_offset"))
        End If

        If ht.ContainsKey("debug_occupancy") Then
            m_bDebugOccupancy = CBool(ht("debug_occupancy"))
        End If
        ' From here on, an absent key restores the default, so these options do not carry over
        ' between settings loads.
        If ht.ContainsKey("full_sync_only_existing") Then
            m_bFullSyncOnlyExisting = CBool(ht("full_sync_only_existing"))
        Else
            m_bFullSyncOnlyExisting = False
        End If

        If ht.ContainsKey("pictures_outside_users") Then
            m_bPicturesOutsideUsers = CBool(ht("pictures_outside_users"))
        End If


        If ht.ContainsKey("disable_pagination") Then
            m_bDisablePagination = CBool(ht("disable_pagination"))
        Else
            m_bDisablePagination = False
        End If

        If ht.ContainsKey("trace_signalr") Then
            m_bTraceSignalREvents = CBool(ht("trace_signalr"))
        Else
            m_bTraceSignalREvents = False
        End If

        If ht.ContainsKey("signalr_events_port") Then
            m_sSignalREventsPort = CStr(ht("signalr_events_port"))
        Else
            m_sSignalREventsPort = "8735"
        End If
        If ht.ContainsKey("signalr_events_https") Then
            m_bSignalREventsHttps = CBool(ht("signalr_events_https"))
        Else
            m_bSignalREventsHttps = False
        End If
        If ht.ContainsKey("signalr_data_change_https") Then
            m_bSignalRDataChangeHttps = CBool(ht("signalr_data_change_https"))
        Else
            m_bSignalRDataChangeHttps = False
        End If

        If ht.ContainsKey("trace_signalr_data_changes") Then
            m_bTraceSignalRDataChange = CBool(ht("trace_signalr_data_changes"))
        Else
            m_bTraceSignalRDataChange = False
        End If
        If ht.ContainsKey("signalr_data_change_user") Then
            m_sSignalRDataChangeUserName = CStr(ht("signalr_data_change_user"))
        Else
            m_sSignalRDataChangeUserName = ""
        End If
        If ht.ContainsKey("signalr_data_change_port") Then
            m_sSignalRDataChangePort = CStr(ht("signalr_data_change_port"))
        Else
            m_sSignalRDataChangePort = "8736"
        End If
        If ht.ContainsKey("signalr_events_enabled") Then
            m_bSignalREventsEnabled = CBool(ht("signalr_events_enabled"))
        Else
            m_bSignalREventsEnabled = True
        End If
        If ht.ContainsKey("signalr_data_changes_enabled") Then
            m_bSignalRDataChangesEnabled = CBool(ht("signalr_data_changes_enabled"))
        Else
            m_bSignalRDataChangesEnabled = True
        End If

        ' The existing-users path fetches each cardholder through AddMissingCardholders, which
        ' downloads photos per badge. Turning this flag off stops UpdateTables also running the
        ' separate UpdatePictures pass.
        If m_bFullSyncOnlyExisting Then
            m_bPicturesOutsideUsers = False
        End If

        'reset the client connection
        If Not _serviceClient Is Nothing Then
            _serviceClient = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when GetVersion returns an object. sErr then holds both the DTU service
    ''' and PW version strings rather than an error, while on an exception it holds the exception
    ''' message.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False
        Dim result As PwDtuServiceReference.PwStatusGetVersion = Nothing
        Try
            result = PwDtuServiceClientInstance.GetVersion


        Catch ex As Exception
            sErr = ex.Message
        End Try

        If result IsNot Nothing Then
            bRet = True
            sErr = "DTU Service : " & result.DtuServiceVersion & vbNewLine & "PW Version:" & result.ProWatchVersion
        Else
            bRet = False
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' obj is the base64 text produced by SerializeSoftwareEventObject. After deserialising,
    ''' PwEvent goes to the software-event handler and AuditLog to the audit handler. Any other type
    ''' leaves bRet False and is logged as an error.
    ''' </summary>
    Public Overrides Function ProcessMessageQueueSoftwareEventList(obj As Object, ByRef lst As List(Of Ralvaria.Models.BaseData), conn As Data.Common.DbConnection, trans As Data.Common.DbTransaction, ByRef sErr As String) As Boolean

        Dim eventObj As Object = DeserializeSoftwareEventObject(CStr(obj))
        Dim bRet As Boolean = False
        If TypeOf (eventObj) Is PwEvent Then
            bRet = RunSoftwareEventForProwatch(eventObj, conn, trans, lst, sErr)
        ElseIf TypeOf (eventObj) Is AuditLog Then
            bRet = RunAuditLogEventForProwatch(eventObj, conn, trans, lst, sErr)
        End If
        If bRet = False Then
            RaiseLoggedEvent("Error Processing Software Event:" & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Same dispatch as the queue path, but obj is already a live object. The method opens its own
    ''' connection and runs without a transaction.
    ''' </summary>
    Public Overrides Function ProcessSoftwareEvent(obj As Object, lType As modDataManagerEnums.LISTS, ByRef lBaseData As System.Collections.Generic.List(Of Ralvaria.Models.BaseData), bRemoveEvent As Boolean, ByRef sErr As String) As Boolean

        Dim bRet As Boolean = False

        Dim conn As Data.Common.DbConnection = Nothing
        Try
            ' Only created here, and the Finally block closes and disposes it whether the handlers
            ' succeed, fail or throw.
            conn = g_dbConn.CreateDbConnection
            conn.Open()
            If TypeOf (obj) Is PwEvent Then
                bRet = RunSoftwareEventForProwatch(obj, conn, Nothing, lBaseData, sErr)
            ElseIf TypeOf (obj) Is AuditLog Then
                bRet = RunAuditLogEventForProwatch(obj, conn, Nothing, lBaseData, sErr)
            End If
            If bRet = False Then
                RaiseLoggedEvent("Error Processing Software Event: " & sErr, Logging.LOG_TYPE.ERROR)
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Exception in ProcessSoftwareEvent: " & modGeneral.GetExceptionText(ex), Logging.LOG_TYPE.ERROR)
        Finally
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If

        End Try

        ' Records are raised only when a handler succeeded, but the post-processing call runs on
        ' lBaseData either way, and its result is what the method returns.
        If bRet Then RaiseMessageQueueDataChanged(lBaseData) ' as the message queue's path does
        Return PostProcessMessageQueueEvents(lBaseData)

    End Function

#Region "User Lookups"

    ''' <summary>
    ''' Caches from a prefixed external_id to a local id for users, groups and badge types.
    ''' ConcurrentDictionary allows reads and writes from several threads without extra locking.
    ''' </summary>
    Private m_dicUserLookup As New ConcurrentDictionary(Of String, Integer)
    Private m_dicGroupLookup As New ConcurrentDictionary(Of String, Integer)
    Private m_dicBadgeTypes As New ConcurrentDictionary(Of String, Integer)
    ''' <summary>
    ''' Adds the external-id prefix, answers from the cache when it can and otherwise reads
    ''' users.external_id from the database. Only ids greater than 0 are cached, so a badge that is
    ''' not yet stored is queried again on each call. Returns -1 when not found.
    ''' </summary>
    Private Function LookupXPEUser(sExternalID As String, conn As Data.Common.DbConnection, trans As Data.Common.DbTransaction) As Integer
        sExternalID = GetExternalIDPrefix() & sExternalID
        If m_dicUserLookup.ContainsKey(sExternalID) Then
            Return m_dicUserLookup.Item(sExternalID)
        Else
            Dim iIDFromDB = g_dbConn.GetIDFromField(sExternalID, "users", "external_id", -1, True, conn, trans, False)
            If iIDFromDB > 0 Then
                m_dicUserLookup(sExternalID) = iIDFromDB
                Return iIDFromDB
            End If
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Same cache-then-database pattern as LookupXPEUser, but for groups. The caller passes the raw
    ''' clearance code id, and this method adds the prefix.
    ''' </summary>
    Private Function LookupXPEGroup(sExternalID As String, conn As Data.Common.DbConnection, trans As Data.Common.DbTransaction) As Integer
        sExternalID = GetExternalIDPrefix() & sExternalID
        If m_dicGroupLookup.ContainsKey(sExternalID) Then
            Return m_dicGroupLookup.Item(sExternalID)
        Else
            Dim iIDFromDB = g_dbConn.GetIDFromField(sExternalID, "groups", "external_id", -1, True, conn, trans, False)
            If iIDFromDB > 0 Then
                m_dicGroupLookup(sExternalID) = iIDFromDB
                Return iIDFromDB
            End If
        End If
        Return -1
    End Function
    ''' <summary>
    ''' Resolves a card's BadgeTypeID, held in badge external_data_2, to a local badge_types id, or
    ''' returns -1.
    ''' </summary>
    Private Function LookupXPEBadgeType(sExternalID As String, conn As Data.Common.DbConnection, trans As Data.Common.DbTransaction) As Integer
        sExternalID = GetExternalIDPrefix() & sExternalID
        If m_dicBadgeTypes.ContainsKey(sExternalID) Then
            Return m_dicBadgeTypes.Item(sExternalID)
        Else
            Dim iIDFromDB = g_dbConn.GetIDFromField(sExternalID, "badge_types", "external_id", -1, True, conn, trans, False)
            If iIDFromDB > 0 Then
                m_dicBadgeTypes(sExternalID) = iIDFromDB
                Return iIDFromDB
            End If
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Replaces the whole user cache with the external_id to id mapping from the table. Stored
    ''' external ids already carry the prefix (see MapProwatchDTUUser), so the keys match those
    ''' LookupXPEUser builds.
    ''' </summary>
    Private Sub FillUserLookupDictionary(conn As Data.Common.DbConnection, trans As Data.Common.DbTransaction)

        RaiseLoggedEvent("Filling User Lookup Table", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
        Dim ht As Hashtable = GetTableMappingsIntoHashTable("users", "external_id", False, conn, trans)

        m_dicUserLookup.Clear()
        For Each k In ht.Keys
            m_dicUserLookup(CStr(k)) = CInt(ht(k))
        Next
    End Sub
    ''' <summary>
    ''' Reloads the group cache. The full user sync calls this only when the cache is empty, so a
    ''' group created later is found through the database fallback in LookupXPEGroup.
    ''' </summary>
    Private Sub FillGroupLookupDictionary(conn As Data.Common.DbConnection, trans As Data.Common.DbTransaction)

        RaiseLoggedEvent("Filling Groups Lookup Table", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
        Dim ht As Hashtable = GetTableMappingsIntoHashTable("groups", "external_id", False, conn, trans)

        m_dicGroupLookup.Clear()
        For Each k In ht.Keys
            m_dicGroupLookup(CStr(k)) = CInt(ht(k))
        Next


    End Sub
    ''' <summary>
    ''' Reloads the badge type cache, following the same pattern as the group cache.
    ''' </summary>
    Private Sub FillBadgeTypesLookupDictionary(conn As Data.Common.DbConnection, trans As Data.Common.DbTransaction)

        RaiseLoggedEvent("Filling Badge Types Lookup Table", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
        Dim ht As Hashtable = GetTableMappingsIntoHashTable("badge_types", "external_id", False, conn, trans)

        m_dicBadgeTypes.Clear()
        For Each k In ht.Keys
            m_dicBadgeTypes(CStr(k)) = CInt(ht(k))
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Turns one PwEvent into either a BadgeActivityData or a UserLastZoneData added to lst. It
    ''' resolves cardholder, reader, door and zone from local tables and converts the event time to
    ''' UTC. Returns True when a record was added or the event was deliberately ignored.
    ''' </summary>
    Private Function RunSoftwareEventForProwatch(obj As Object, conn As Data.Common.DbConnection, trans As Data.Common.DbTransaction, ByRef lst As List(Of Ralvaria.Models.BaseData), ByRef sErr As String) As Boolean

        Dim bRet As Boolean = False


        Try

            'Make sure that Occupancy is enabled - SOFTWARE EVENTS ONLY WORK if occupancy is enabled
            If m_bPullOccupancy = False AndAlso m_bActivitiesFromDM = False Then
                sErr = "Activity or Occupancy Processing is required for software events."
                Return False
            End If
            ' The cast throws for any other type, which the outer Catch turns into a False result.
            Dim evtObject As PwEvent = CType(obj, PwEvent)


            Dim currentLastZoneObject As New UserLastZoneData
            Dim sBadgeID As String = ""

            ' Prefers the badge ID on the event. Otherwise it reads badges.external_data for the
            ' card number, because MapProwatchDTUBadge stores the owning BadgeID there.
            If evtObject.Badge IsNot Nothing AndAlso Not String.IsNullOrEmpty(evtObject.Badge.BadgeID) Then
                sBadgeID = evtObject.Badge.BadgeID
            Else
                'Look up Badge ID from Card if we dont have the badgeID
                Dim sSQL = "SELECT external_data from badges where badges.badge_no=@badge_no AND deleted_at IS NULL and external_id IS NOT NULL"
                Dim lstSearchParams1 As New List(Of Data.Common.DbParameter)

                lstSearchParams1.Add(g_dbConn.NewDbParameter("badge_no", Data.DbType.String, evtObject.Card.CardNumber))

                Using cmd1 As Data.Common.DbCommand = g_dbConn.NewDbCommand(sSQL, conn, trans)
                    cmd1.Parameters.AddRange(lstSearchParams1.ToArray)

                    Using rTemp As Data.Common.DbDataReader = cmd1.ExecuteReader
                        If rTemp.Read Then
                            sBadgeID = NullToString(rTemp.Item("external_data"), "")

                        End If
                    End Using
                End Using
            End If

            ' With no badge ID there is nobody to attach the event to, so the event fails with a
            ' message.
            If String.IsNullOrEmpty(sBadgeID) Then
                sErr = "Pw.Badge is empty"
                Return False
            End If

            Dim iUserID = -1

            iUserID = LookupXPEUser(sBadgeID, conn, trans)

            ' For an unknown cardholder, the cardholder (with photo) is downloaded into lst so
            ' that a later event can match. This event itself still returns False and adds no
            ' activity or zone record.
            If iUserID < 0 Then
                If Not String.IsNullOrEmpty(sBadgeID) Then
                    AddMissingCardholders(New List(Of String) From {sBadgeID}, lst, conn, trans, False, True)
                End If
                Return False
            End If
            currentLastZoneObject.id = iUserID
            ' Stored prefixed so the record matches users.external_id.
            currentLastZoneObject.external_id = GetExternalIDPrefix() & sBadgeID

            'Get the Doors and READERS from PW
            Dim sHWID As String = evtObject.HardwareID
            Dim sDoorName As String = ""
            Dim iDoorID As Integer = -1

            'First Translate the PW READER to XPE READER
            Dim lstSearchParams As New List(Of Data.Common.DbParameter)
            ' readers.external_data holds the hardware ID that MapProwatchDTUReader copied from
            ' the service, so the event's HardwareID maps straight to a local reader row.
            lstSearchParams.Add(g_dbConn.NewDbParameter("hardware_id", DbType.String, sHWID))

            Dim dtLocalReaders = g_dbConn.GetDataTableBySQL("SELECT * from readers where deleted_at IS NULL AND (external_data = @hardware_id) ", lstSearchParams, conn, trans, sErr)
            If dtLocalReaders Is Nothing Then
                RaiseLoggedEvent("Error Pulling Reader for Event: " & sErr, Logging.LOG_TYPE.ERROR)
                sErr = "Error Pulling Reader for Event: " & sErr
                Return False
            End If
            ' An unknown reader is not an error. The method returns True with nothing added, and
            ' sErr keeps the event text for the caller.
            If dtLocalReaders.Rows.Count = 0 Then
                RaiseLoggedEvent("No Reader Found for Event" & vbNewLine & EventHelper.EventToString(evtObject), Logging.LOG_TYPE.DEBUG)
                sErr = "No Reader Found for Event" & vbNewLine & EventHelper.EventToString(evtObject)
                Return True
            End If
            Dim iReaderID As Integer = NullToInteger(dtLocalReaders(0).Item("id"), -1)
            Dim bNoDoorFound = False

            Dim lstSearchParams2 As New List(Of Data.Common.DbParameter)
            lstSearchParams2.Add(g_dbConn.NewDbParameter("hardware_id", DbType.String, sHWID))
            ' A door matches when the hardware ID is its main reader (external_data) or its paired
            ' secondary reader (paired_external_data).
            Dim dtLocalDoors = g_dbConn.GetDataTableBySQL("SELECT * from doors where 
deleted_at IS NULL AND ((external_data = @hardware_id) OR (paired_external_data IS NOT NULL AND paired_external_data=@hardware_id))",
                                                          lstSearchParams2, conn, trans, sErr)
            If dtLocalDoors Is Nothing Then
                RaiseLoggedEvent("Error Pulling Door for Event: " & sErr, Logging.LOG_TYPE.ERROR)
                Return False
            End If
            ' Fallback query that uses the local reader id stored in the door's entry or exit
            ' reader column. iReaderID is an Integer, so the concatenated SQL holds only digits.
            If dtLocalDoors.Rows.Count = 0 Then
                'try pulling by external_entry_reader_id or external_exit_reader_id
                dtLocalDoors = g_dbConn.GetDataTableBySQL("SELECT * from doors where deleted_at IS NULL AND (external_entry_reader_id=" & iReaderID _
                                                          & " OR external_exit_reader_id=" & iReaderID & ")", conn, trans, sErr)

                If dtLocalDoors Is Nothing Then
                    RaiseLoggedEvent("Error Pulling Door based on external reader_id for Event: " & sErr, Logging.LOG_TYPE.ERROR)
                    Return False
                End If
                ' No door at all does not stop the event. The occupancy record is flagged to skip
                ' the zone update but still records the last seen reader and time.
                If dtLocalDoors.Rows.Count = 0 Then
                    If Not m_bPullOccupancy Then
                        RaiseLoggedEvent("Can't Retrieve Door for Event: " & sErr, Logging.LOG_TYPE.DEBUG)
                    End If
                    bNoDoorFound = True
                Else
                    RaiseLoggedEvent("External Reader is Mapped to Local Door", Logging.LOG_TYPE.DEBUG)
                End If
            End If
            If Not bNoDoorFound Then
                iDoorID = NullToInteger(dtLocalDoors(0).Item("id"), -1)
                ' When the hardware ID is the paired secondary reader, the person is taken to be
                ' moving into zone_1. Otherwise, including doors found only through the fallback
                ' query, they move into zone_2.
                If sHWID = NullToString(dtLocalDoors(0).Item("paired_external_data"), "") Then
                    'this is the Second Reader
                    currentLastZoneObject.current_zone_id = NullToInteger(dtLocalDoors(0).Item("zone_1_id"), -1)
                Else
                    'zone 2
                    currentLastZoneObject.current_zone_id = NullToInteger(dtLocalDoors(0).Item("zone_2_id"), -1)
                End If
                sDoorName = NullToString(dtLocalDoors(0).Item("name"), "")
            Else
                currentLastZoneObject.ignore_occupancy_update = True
            End If


            Dim sReaderName As String = NullToString(dtLocalReaders(0).Item("name"), "")


            Dim dtActivityTime As Date = evtObject.EventDate
            ' The reader's timezone_info is read as a system time zone id, falling back to the
            ' machine's local zone. The event time is treated as that zone's wall clock and
            ' converted to UTC. An unknown id throws and ends in the outer Catch.
            Dim sTimeZoneID As String = NullToString(dtLocalReaders(0).Item("timezone_info"), "")
            If String.IsNullOrEmpty(sTimeZoneID) Then
                sTimeZoneID = TimeZoneInfo.Local.Id
            End If
            Dim sourceTimeZone As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(sTimeZoneID)
            dtActivityTime = TimeZoneInfo.ConvertTimeToUtc(dtActivityTime, sourceTimeZone)

            ' The zone timestamp is set only when a zone was resolved. The last-seen reader and
            ' time are always set.
            If currentLastZoneObject.current_zone_id > 0 Then
                currentLastZoneObject.current_zone_timestamp = dtActivityTime
            End If
            currentLastZoneObject.last_seen_reader_id = iReaderID
            currentLastZoneObject.last_seen_timestamp = dtActivityTime

            ' When both modes are enabled, activity records win, because the occupancy branch is
            ' an ElseIf.
            If m_bActivitiesFromDM Then
                'Use the current_zone_id as the entry/exit time - assume it is the outside zone and put the proper zone for Activity 
                If Not String.IsNullOrEmpty(currentLastZoneObject.external_id) Then
                    Dim activityData As New BadgeActivityData()

                    Dim iBadgeID As Integer = -1
                    Dim sCardnumber As String = ""
                    If evtObject.Card IsNot Nothing Then
                        sCardnumber = evtObject.Card.CardNumber
                        'grab the local badge id from the table
                        iBadgeID = g_dbConn.GetIDFromField(evtObject.Card.CardNumber, "badges", "badge_no", -1, False, conn, trans, False)
                    End If

                    If Not String.IsNullOrEmpty(sCardnumber) Then
                        Dim lstParams As New List(Of Data.Common.DbParameter)
                        lstParams.Add(g_dbConn.NewDbParameter("badge_no", DbType.String, sCardnumber))
                        ' Looks for an existing activity with no external_id, the same card and
                        ' the same UTC timestamp. If one is found, the method returns True and
                        ' adds nothing. FFFFFFF drops trailing zeros, so a time of
                        ' 12:00:05.5000000 is written as 12:00:05.5.
                        Dim iIDFromDB As Integer = g_dbConn.ExecuteScalarQuery("select id from badge_activities where external_id IS NULL AND badge_no=@badge_no AND timestamp='" & Format(dtActivityTime, "yyyy-MM-dd HH:mm:ss.FFFFFFF") & "'",
                                lstParams, "", conn, trans, "")
                        If iIDFromDB > 0 Then
                            'Already created a software event - skip it
                            Return True
                        End If
                    End If

                    If bNoDoorFound Then
                        activityData.ignore_occupancy_update = True
                    End If
                    activityData.badge_id = iBadgeID
                    activityData.badge_no = sCardnumber
                    activityData.door_id = iDoorID
                    ' Events reaching this point are always recorded as granted. Denied attempts
                    ' are not distinguished here.
                    activityData.entry_granted = True
                    ' Setting external_id to the service's EventID sets these records apart from
                    ' activities with a NULL external_id, which the duplicate check above looks
                    ' for.
                    activityData.external_id = evtObject.EventID
                    activityData.full_text = EventHelper.EventToString(evtObject)
                    activityData.reader_id = iReaderID
                    activityData.timestamp = dtActivityTime
                    activityData.user_id = iUserID

                    ' The name is stored as "Last, First" only when the event carries badge data.
                    If evtObject.Badge IsNot Nothing Then activityData.user_name = evtObject.Badge.LastName & ", " & evtObject.Badge.FirstName
                    activityData.zone_end_id = currentLastZoneObject.current_zone_id
                    lst.Add(activityData)
                    bRet = True
                End If
            ElseIf m_bPullOccupancy Then
                If Not String.IsNullOrEmpty(currentLastZoneObject.external_id) Then
                    ' An occupancy record is only worth sending when it updates something, either
                    ' a zone or a last seen reader.
                    If currentLastZoneObject.current_zone_id > 0 OrElse currentLastZoneObject.last_seen_reader_id > 0 Then
                        lst.Add(currentLastZoneObject)
                        bRet = True
                    End If
                End If
            End If
            ' The debug summary is logged for both branches and also when neither added a record.
            Dim sMsg As String = "Software Event Processed." & vbNewLine &
                    "User: " & NullToString(evtObject.Badge?.FirstName, "") & " " & NullToString(evtObject.Badge?.LastName, "") & vbNewLine &
                    "Incoming Timestamp: " & Format(evtObject.EventDate, "yyyy-MM-dd HH:mm:ss") & " - " & sTimeZoneID & vbNewLine
            sMsg &= "Reader: " & sReaderName & vbNewLine
            If Not String.IsNullOrEmpty(sDoorName) Then
                sMsg &= "Door: " & sDoorName & vbNewLine
            End If
            If currentLastZoneObject.current_zone_id > 0 Then
                sMsg &= "Zone: " & CStr(currentLastZoneObject.current_zone_id) & vbNewLine
            End If
            RaiseLoggedEvent(sMsg, Logging.LOG_TYPE.DEBUG)

        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Error in RunSoftwareEventForProwatch: " & vbNewLine &
                             modGeneral.GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Builds an empty record from the audit entry and then fetches current data for it. Users and
    ''' pictures re-download the whole cardholder, the second with its photo. Cards call GetCard.
    ''' Group-user entries go into lst as they are. A non-AuditLog object returns True without doing
    ''' anything.
    ''' </summary>
    Private Function RunAuditLogEventForProwatch(obj As Object, conn As Data.Common.DbConnection, trans As Data.Common.DbTransaction, ByRef lst As List(Of Ralvaria.Models.BaseData), ByRef sErr As String) As Boolean

        Dim bRet As Boolean = True

        If TypeOf (obj) Is AuditLog Then
            Dim oBase = GetEmptyBaseDataForAuditLog(CType(obj, AuditLog))
            Try
                If TypeOf (oBase) Is UserData Then
                    ' For user tables the external_id is the hex form of Key1 built by
                    ' ConvertAuditLogKeyToString, and it is passed on as the badge ID to fetch.
                    AddMissingCardholders(New List(Of String) From {oBase.external_id}, lst, conn, trans, False, False)
                ElseIf TypeOf (oBase) Is BadgeData Then
                    AddMissingOrUpdatedBadge(New List(Of BaseData) From {oBase}, lst, conn, trans, False)
                ElseIf TypeOf (oBase) Is PictureData Then
                    AddMissingCardholders(New List(Of String) From {oBase.external_id}, lst, conn, trans, False, True)
                Else
                    lst.Add(oBase)
                End If

            Catch ex As Exception
                bRet = False
                RaiseLoggedEvent("Error in RunAuditLogEventForProwatch" & vbNewLine &
                                 modGeneral.GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)

            End Try
        End If


        Return bRet
    End Function

#Region "Serialize/Deserialize Software Events"

    ''' <summary>
    ''' Writes the event with DataContractSerializer into UTF-8 XML, reads it back as text and
    ''' base64-encodes it via modGeneral. Any type other than PwEvent or AuditLog encodes an empty
    ''' string.
    ''' </summary>
    Public Overrides Function SerializeSoftwareEventObject(obj As Object) As String

        Dim s As String = ""
        If TypeOf (obj) Is PwEvent Then


            Dim serializer As New DataContractSerializer(GetType(PwEvent))
            Using ms As New MemoryStream
                Dim checkRec As PwEvent = CType(obj, PwEvent)

                ' Position must go back to 0 after writing, or ReadToEnd would start at the end of
                ' the stream and return nothing.
                serializer.WriteObject(ms, checkRec)
                ms.Position = 0
                Using rdr As New StreamReader(ms)
                    s = rdr.ReadToEnd


                End Using
            End Using
        ElseIf TypeOf (obj) Is AuditLog Then

            Dim serializer As New DataContractSerializer(GetType(AuditLog))
            Using ms As New MemoryStream
                Dim checkRec As AuditLog = CType(obj, AuditLog)

                serializer.WriteObject(ms, checkRec)
                ms.Position = 0
                Using rdr As New StreamReader(ms)
                    s = rdr.ReadToEnd


                End Using
            End Using
        End If

        Return modGeneral.SerializeDatatoB64(s)
    End Function
    ''' <summary>
    ''' Reverses SerializeSoftwareEventObject. After base64 decoding, XML whose text begins with
    ''' "&lt;AuditLog" is read as an AuditLog, and all other text is read as a PwEvent.
    ''' </summary>
    Protected Overrides Function DeserializeSoftwareEventObject(obj As String) As Object
        Dim s As String = CStr(modGeneral.DeSerializeDataFromB64(obj))

        If s.StartsWith("<AuditLog") Then


            Dim auditLogRecord As AuditLog = Nothing

            Dim serializer As New DataContractSerializer(GetType(AuditLog))
            Using ms = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(s))

                auditLogRecord = CType(serializer.ReadObject(ms), AuditLog)
            End Using
            Return auditLogRecord
        Else


            Dim pwevt As PwEvent

            Dim serializer As New DataContractSerializer(GetType(PwEvent))
            Using ms = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(s))

                pwevt = CType(serializer.ReadObject(ms), PwEvent)
            End Using
            Return pwevt

        End If

    End Function
#End Region


    ''' <summary>
    ''' Adds nothing to the base class's software event processing.
    ''' </summary>
    Public Overrides Sub ProcessSoftwareEvents()

        MyBase.ProcessSoftwareEvents()


    End Sub

#Region "Event Monitoring"
    ''' <summary>
    ''' Turns each character of an audit key into its ASCII byte and writes the bytes as a hex
    ''' string prefixed with "0x". GetEmptyBaseDataForAuditLog uses this to build external ids from
    ''' the raw key text.
    ''' </summary>
    Private Function ConvertAuditLogKeyToString(ascData As String) As String
        Dim ByteArrayData As Byte() = modByteFunctions.StringToByteArrayASCII(ascData)
        Return "0x" & modByteFunctions.ByteArrayToHexString(ByteArrayData, False, -1, -1)
    End Function

    ''' <summary>
    ''' Only the two operation codes this class tests for. Other al.Operation values are treated as
    ''' neither update nor delete.
    ''' </summary>
    Private Enum AuditLogOperation
        Update = 2
        Delete = 4
    End Enum

    ''' <summary>
    ''' Chooses an empty record type from the audit entry's table name and fills only its
    ''' external_id, plus deleted_at for deletes where handled. The content is fetched afterwards by
    ''' RunAuditLogEventForProwatch. Tables not listed return Nothing.
    ''' </summary>
    Private Function GetEmptyBaseDataForAuditLog(al As AuditLog) As BaseData
        Dim oRet As BaseData = Nothing
        Select Case al.TableName
            Case "BADGE_C"
                oRet = New BadgeData
                ' Card changes use Key2 as it is, without hex conversion. AddMissingOrUpdatedBadge
                ' later passes this value to GetCard.
                oRet.external_id = CStr(al.Key2)

                If al.Operation = AuditLogOperation.Delete Then
                    oRet.deleted_at = CStr(al.AuditTime)
                End If
            Case "BADGE_CC"
                Dim sType As String = ConvertAuditLogKeyToString(CStr(al.Key1)) 'GROUP = 0x4700
                Dim sID1 As String = CStr(al.Key2)  'CardholderID
                Dim sID2 As String = ConvertAuditLogKeyToString(CStr(al.Key3)) 'Group #
                oRet = New GroupUserData
                ' The composite id is built as hex group, underscore, hex type, underscore,
                ' cardholder id, in that order.
                oRet.external_id = sID2 & "_" & sType & "_" & sID1

                If al.Operation = AuditLogOperation.Delete Then
                    oRet.deleted_at = CStr(al.AuditTime)
                End If

            ' Every badge-related table reduces to "refresh the cardholder", keyed by the hex form
            ' of Key1.
            Case "BADGE", "BADGE_V", "BADGE_K", "BADGE_CL", "BADGE_CERT", "BADGE_SCC"
                oRet = New UserData
                oRet.external_id = ConvertAuditLogKeyToString(CStr(al.Key1))
            Case "BLOBS"
                oRet = New PictureData
                oRet.external_id = ConvertAuditLogKeyToString(CStr(al.Key1))
        End Select


        Return oRet
    End Function
    ''' <summary>
    ''' Queues each changed audit entry separately, through the message queue when MSMQ is enabled
    ''' and otherwise through the database. A failure is logged and the loop continues with the next
    ''' entry.
    ''' </summary>
    Private Sub OnAuditLogDataChange(o As List(Of AuditLog))
        For Each al In o
            Dim b1 As Byte() = modByteFunctions.StringToByteArrayASCII(CStr(al.Key1))
            Dim sID = "0x" & modByteFunctions.ByteArrayToHexString(b1)

            Dim sErr As String = ""
            Try

                If m_bEnableMSMQ Then
                    If Not InsertSoftwareEventObjectIntoMessageQueue(al, sErr) Then
                        RaiseLoggedEvent("Failed TypeOf insert software event into queue- " & sErr, Logging.LOG_TYPE.ERROR)
                    End If
                Else
                    ' Passes False as the third argument, where OnProwatchEvent passes True for
                    ' events.
                    If Not InsertSoftwareEventObjectIntoDatabase(al, modDataManagerEnums.LISTS.SOFTWARE_EVENTS, False, sErr) Then
                        RaiseLoggedEvent("Failed TypeOf insert software event into queue- " & sErr, Logging.LOG_TYPE.ERROR)
                    End If
                End If


            Catch ex As Exception

                RaiseLoggedEvent("Error during insert software event into queue- " & modGeneral.GetExceptionText(ex), Logging.LOG_TYPE.ERROR)

            End Try


        Next
    End Sub

    ''' <summary>
    ''' Receives live events from the events subscription and queues only those whose EventCode text
    ''' is listed in event_types. For example, with {"1","5"} an event code 5 passes, while an entry
    ''' stored as " 5" would not match.
    ''' </summary>
    Private Sub OnProwatchEvent(p As PwEvent)

        Dim sErr As String = ""

        If Not m_lstEventTypes.Contains(p.EventCode.ToString) Then
            RaiseLoggedEvent("Prowatch Event Code Skipped: " & p.EventCode & vbNewLine & EventHelper.EventToString(p) & vbNewLine, Logging.LOG_TYPE.DEBUG)
            Return
        Else
            RaiseLoggedEvent("Prowatch Event Received: " & vbNewLine & EventHelper.EventToString(p) & vbNewLine, Logging.LOG_TYPE.DEBUG)
        End If

        If m_bEnableMSMQ Then
            If Not InsertSoftwareEventObjectIntoMessageQueue(p, sErr) Then
                RaiseLoggedEvent("Failed TypeOf insert software event into queue- " & sErr, Logging.LOG_TYPE.ERROR)
            End If
        Else
            If Not InsertSoftwareEventObjectIntoDatabase(p, modDataManagerEnums.LISTS.SOFTWARE_EVENTS, True, sErr) Then
                RaiseLoggedEvent("Failed TypeOf insert software event into queue- " & sErr, Logging.LOG_TYPE.ERROR)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Watching requires occupancy or activity processing, because software events produce nothing
    ''' else. The external-id caches are reloaded before the subscriptions open, so early events
    ''' find users, groups and badge types.
    ''' </summary>
    Public Overrides Sub StartWatchingTables()
        If (Not m_bActivitiesFromDM) AndAlso (m_bPullOccupancy = False) Then
            RaiseLoggedEvent("Prowatch DM Needs to Pull Occupancy or Activites to Watch Tables", Logging.LOG_TYPE.ERROR)
            Return
        End If

        MyBase.StartWatchingTables()

        FillUserLookupDictionary(Nothing, Nothing)
        FillGroupLookupDictionary(Nothing, Nothing)
        FillBadgeTypesLookupDictionary(Nothing, Nothing)

        StartSignalREventSubscription()
        StartSignalRDataChangeSubscription()
    End Sub

#Region "Subscriptions"
    ''' <summary>
    ''' Set only while a subscription is running. The Stop methods detach the handler, close the
    ''' subscription and set the field back to Nothing.
    ''' </summary>
    Private eventSubscription As ProwatchEventSubscription = Nothing
    Private dataChangeSubscription As ProwatchDataChangeSubscription = Nothing

    Private Sub StartSignalREventSubscription()
        If Not m_bSignalREventsEnabled Then Return

        Try
            Dim sSignalREventsPrefix As String = "http://"
            If m_bSignalREventsHttps Then
                sSignalREventsPrefix = "https://"
            End If

            Dim sUrl As String = $"{sSignalREventsPrefix}{m_sServerIP}:{m_sSignalREventsPort}/pwevents"
            RaiseLoggedEvent($"Starting up SignalR Event Subscription at {sUrl}", Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION)
            eventSubscription = New ProwatchEventSubscription(sUrl, m_sSignalREventsUser, m_sSignalREventsWorkstation, AddressOf RaiseLoggedEvent, m_bTraceSignalREvents)
            AddHandler eventSubscription.OnProwatchEvent, AddressOf OnProwatchEvent
            eventSubscription.Subscribe()
        Catch ex As Exception
            RaiseLoggedEvent($"Error Starting up SignalR:{modGeneral.GetExceptionText(ex)}", Logging.LOG_TYPE.ERROR)
        End Try
    End Sub
    ''' <summary>
    ''' Stops the base watcher and then both subscriptions. Each handler is removed before Close, so
    ''' this class no longer receives callbacks from a closed subscription.
    ''' </summary>
    Public Overrides Sub StopWatchingTables()

        MyBase.StopWatchingTables()

        StopSignalREventsSubscription()
        StopSignalRDataChangeSubscription()

    End Sub
    Private Sub StartSignalRDataChangeSubscription()
        If Not m_bSignalRDataChangesEnabled Then Return

        Try
            Dim sDataChangePrefix As String = "http://"
            If m_bSignalRDataChangeHttps Then
                sDataChangePrefix = "https://"
            End If

            Dim sDataChangeUrl As String = $"{sDataChangePrefix}{m_sServerIP}:{m_sSignalRDataChangePort}/PWDataService"

            RaiseLoggedEvent($"Starting SignalR Data Change Connection to {sDataChangeUrl}", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
            dataChangeSubscription = New ProwatchDataChangeSubscription(sDataChangeUrl, m_sSignalRDataChangeUserName, AddressOf RaiseLoggedEvent, m_bTraceSignalRDataChange)
            AddHandler dataChangeSubscription.OnAuditLogDataChange, AddressOf OnAuditLogDataChange

            dataChangeSubscription.Subscribe()
        Catch ex As Exception
            RaiseLoggedEvent($"Error Starting up SignalR:{modGeneral.GetExceptionText(ex)}", Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End Try
    End Sub
    ''' <summary>
    ''' Does nothing when the subscription was never started or has already been stopped.
    ''' </summary>
    Private Sub StopSignalREventsSubscription()
        If eventSubscription IsNot Nothing Then
            RemoveHandler eventSubscription.OnProwatchEvent, AddressOf OnProwatchEvent
            eventSubscription.Close()
            eventSubscription = Nothing
        End If
    End Sub
    Private Sub StopSignalRDataChangeSubscription()
        If dataChangeSubscription IsNot Nothing Then
            RemoveHandler dataChangeSubscription.OnAuditLogDataChange, AddressOf OnAuditLogDataChange
            dataChangeSubscription.Close()
            dataChangeSubscription = Nothing
        End If
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Converts a local activity into a PwIssueEvent and sends it through IssueReaderEvent. It
    ''' resolves the reader's hardware ID, picks an event type from the grant state and notes, and
    ''' maps the service result onto ACTIVITY_RESULT.
    ''' </summary>
    Public Overrides Function AddActivity(obj As ActivityData, args As Object, ByRef sErr As String, Optional conn As Data.Common.DbConnection = Nothing, Optional trans As Data.Common.DbTransaction = Nothing) As ACTIVITY_RESULT

        Dim ret As ACTIVITY_RESULT = ACTIVITY_RESULT.SUCCESS_NO_ERROR
        Dim bExitDoor As Boolean = False

        Dim sHWID As String = ""

        ' Badge activity is tied to a door, so the reader is chosen from the door's reader
        ' columns. Other activity uses its own reader, switched to the reader's muster reader when
        ' one is set.
        If TypeOf obj Is BadgeActivityData Then
            'Look up door info
            If String.IsNullOrEmpty(CStr(obj.door_id)) OrElse obj.door_id = -1 Then
                sErr = "Door Not Found from Activity"
                Return ACTIVITY_RESULT.INVALID_DATA_ERROR
            End If

            Dim dr = g_dbConn.GetDataRowsBySQL("SELECT * from doors where id=" & CStr(obj.door_id), conn, trans, "")
            If dr Is Nothing Then
                'db error
                Return ACTIVITY_RESULT.DB_ERROR
            End If
            If dr.Count <> 1 Then
                sErr = "Activity invalid doors data."
                Return ACTIVITY_RESULT.INVALID_DATA_ERROR
            End If
            ' Compares the activity's destination zone with the door's zone_2_id. A match takes
            ' the external_entry_reader_id column, and any other destination takes
            ' external_exit_reader_id. Both columns hold local reader ids.
            bExitDoor = (NullToInteger(dr(0).Item("zone_2_id"), -1) = obj.zone_end_id)

            'Determine if Entry or Exit From Door
            If bExitDoor Then
                sHWID = NullToString(dr.Item(0).Item("external_entry_reader_id"), "")
            Else
                sHWID = NullToString(dr.Item(0).Item("external_exit_reader_id"), "")
            End If
        Else
            ' A reader whose external_muster_reader_id is greater than 0 sends its muster activity
            ' as that reader instead.
            Dim iMusteredReaderID As Integer = CInt(g_dbConn.GetFieldFromDB(cXPE_DB.TABLE_READERS, "id = " & CStr(obj.reader_id), g_dbConn.ConnectionString, "external_muster_reader_id", Nothing, conn, trans))
            If iMusteredReaderID > 0 Then
                sHWID = CStr(iMusteredReaderID)
            Else
                sHWID = CStr(obj.reader_id)
            End If
        End If

        If String.IsNullOrEmpty(sHWID) Then
            sErr = "Reader External ID is Empty"
            Return ACTIVITY_RESULT.INVALID_DATA_ERROR
        End If

        'First lookup Reader External ID based in the object ID
        Dim sScopedReaderHWID As String = CStr(g_dbConn.GetFieldFromDB(cXPE_DB.TABLE_READERS, "id = " & sHWID, g_dbConn.ConnectionString, cXPE_DB.FIELD_EXTERNAL_DATA, Nothing, conn, trans))

        ' A missing hardware ID sets an error result. The event is still built, but the send below
        ' is skipped because ret is no longer 0.
        If String.IsNullOrEmpty(sScopedReaderHWID) Then
            ret = ACTIVITY_RESULT.INVALID_DATA_ERROR
            sErr = "Reader Record not found from field id.  reader_id=" & obj.reader_id
        End If

        Dim sBadgeID As String = CStr(g_dbConn.GetFieldFromDB(cXPE_DB.TABLE_BADGES, "id = " & CStr(obj.badge_id), g_dbConn.ConnectionString, cXPE_DB.FIELD_EXTERNAL_ID, Nothing, conn, trans))

        Dim xpeReader As New PwDtuServiceReference.PwIssueEvent()

        xpeReader.CardNumber = obj.badge_no

        ' Local activity times are kept in UTC. ToLocalTime converts them to machine-local time,
        ' and treats an Unspecified DateTime as UTC.
        xpeReader.EventDate = obj.timestamp.ToLocalTime
        xpeReader.EventType = PwDtuServiceReference.pwEventMessageType.UNKNOWN_CARD
        xpeReader.HardwareID = sScopedReaderHWID

        ' Muster activity is always sent as a grant. Otherwise an unknown user (-1) is
        ' UNKNOWN_CARD, a granted entry is a grant, and a denial is classified from its notes.
        If TypeOf (obj) Is MusterActivityData Then
            If m_bUseLocalGrants Then
                xpeReader.EventType = PwDtuServiceReference.pwEventMessageType.LOCAL_GRANT
            Else
                xpeReader.EventType = PwDtuServiceReference.pwEventMessageType.HOST_GRANT
            End If
        Else
            If obj.user_id = -1 Then
                xpeReader.EventType = PwDtuServiceReference.pwEventMessageType.UNKNOWN_CARD
            Else
                If obj.entry_granted Then
                    If m_bUseLocalGrants Then
                        xpeReader.EventType = PwDtuServiceReference.pwEventMessageType.LOCAL_GRANT
                    Else
                        xpeReader.EventType = PwDtuServiceReference.pwEventMessageType.HOST_GRANT
                    End If
                Else
                    ' Notes are upper-cased and tested in order, and the first keyword found wins.
                    ' For example, "Card expired" becomes "CARD EXPIRED", which contains EXPIRED
                    ' and gives EXPIRED_CARD before any later test runs.
                    Dim sNotes As String = NullToString(obj.notes, "")
                    If sNotes.ToUpper.Contains("EXPIRED") Then
                        xpeReader.EventType = PwDtuServiceReference.pwEventMessageType.EXPIRED_CARD
                    ElseIf sNotes.ToUpper.Contains("INACTIVE") Then
                        xpeReader.EventType = PwDtuServiceReference.pwEventMessageType.INVALID_ISSUE
                    ElseIf sNotes.ToUpper.Contains("NOT ACTIVE YET") Then
                        xpeReader.EventType = PwDtuServiceReference.pwEventMessageType.UNACCT_ATTEMPT
                    ElseIf sNotes.ToUpper.Contains("NOT AT THIS TIME") Then
                        xpeReader.EventType = PwDtuServiceReference.pwEventMessageType.INVALID_CARD_TIMEZONE
                    ElseIf sNotes.ToUpper.Contains("DENY ANTIPASSBACK") Then
                        xpeReader.EventType = PwDtuServiceReference.pwEventMessageType.ANTIPASSBACK_VIOLATION
                    ElseIf sNotes.ToUpper.Contains("INVALID FACILITY CODE") Then
                        xpeReader.EventType = PwDtuServiceReference.pwEventMessageType.INVALID_FACILITY_CODE
                    ElseIf TypeOf obj Is VerifyActivityData Then
                        xpeReader.EventType = PwDtuServiceReference.pwEventMessageType.HOST_DENY_VERIFICATION
                    Else
                        ' With no keyword and no verification activity, a denial that reached a
                        ' zone_2 destination is HOST_DENY, and any other destination is
                        ' RDR_EXIT_DENIED.
                        If bExitDoor Then
                            xpeReader.EventType = PwDtuServiceReference.pwEventMessageType.HOST_DENY
                        Else
                            xpeReader.EventType = PwDtuServiceReference.pwEventMessageType.RDR_EXIT_DENIED
                        End If
                    End If

                End If
            End If
        End If


        ' ret is compared with 0 rather than by name, so only an activity with no earlier error is
        ' sent.
        If ret = 0 Then

            RaiseLoggedEvent("Sending IssueReaderEvent Activity Via API: " & vbNewLine &
                     "badge: " & obj.badge_no & vbNewLine &
                     "Reader ID: " & sHWID & vbNewLine &
                     "Reader HWID: " & sScopedReaderHWID & vbNewLine &
                     "timestamp: " & CStr(obj.timestamp) & vbNewLine &
                     "transCode: " & CStr(xpeReader.EventType) & vbNewLine &
                     "transType: " & xpeReader.EventType.ToString, Logging.LOG_TYPE.DEBUG)
            ' The same text as the debug log line is sent as the event's Message.
            Dim sEventMessage = "Sending IssueReaderEvent Activity Via API: " & vbNewLine &
                    "badge: " & obj.badge_no & vbNewLine &
                    "Reader ID: " & sHWID & vbNewLine &
                    "Reader HWID: " & sScopedReaderHWID & vbNewLine &
                    "timestamp: " & CStr(obj.timestamp) & vbNewLine &
                    "transCode: " & CStr(xpeReader.EventType) & vbNewLine &
                    "transType: " & xpeReader.EventType.ToString
            If sEventMessage Is Nothing Then

                sEventMessage = ""
            End If
            xpeReader.Message = sEventMessage

            Try

                ' A non-success status maps to REFRESH_NEEDED_PIPOLL_FAIL with the service's text.
                ' An unreachable endpoint maps to CONNECTION_ERROR, and any other exception to
                ' CONFIG_ERROR.
                Dim result As PwDtuServiceReference.PwStatus = PwDtuServiceClientInstance().IssueReaderEvent(xpeReader)
                If result.TransStatus = PwDtuServiceReference.PwStatus.pwTransStatus.Success Then
                    ret = ACTIVITY_RESULT.SUCCESS_NO_ERROR
                Else
                    ret = ACTIVITY_RESULT.REFRESH_NEEDED_PIPOLL_FAIL
                    sErr = result.TransStatusText
                End If
            Catch ex As EndpointNotFoundException
                sErr = ex.Message
                ret = ACTIVITY_RESULT.CONNECTION_ERROR
            Catch ex As Exception
                sErr = ex.Message
                ret = ACTIVITY_RESULT.CONFIG_ERROR
            End Try

        End If

        Return ret
    End Function
    ''' <summary>
    ''' Opens the setup form on the current settings hashtable and database and returns the form's
    ''' dialog result.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As DialogResult
        Dim frmSetup As New frmProwatchDTUDataSetup

        Return frmSetup.ShowDataSetup(m_htSettings, g_dbConn)

    End Function

#Region "API METHODS"

#Region "Update Tables"

    ''' <summary>
    ''' When activities come from this manager, the activity update reuses the area-occupancy pull.
    ''' When they do not, it returns False because bSuccess starts False, unlike UpdateOccupancy,
    ''' which returns True when disabled.
    ''' </summary>
    Public Overrides Function UpdateActivities(sender As Object) As Boolean

        RaiseLoggedEvent("UpdateActivities ProwatchDTU Start", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
        Dim bSuccess As Boolean = False
        Dim sError As String = ""
        If m_bActivitiesFromDM Then
            bSuccess = UpdateOccupancyFromPW(sError)
            If Not bSuccess Then
                RaiseLoggedEvent("Error updating PW DTU occupancy: " & sError, Logging.LOG_TYPE.ERROR)
            End If
        End If
        RaiseLoggedEvent("UpdateActivities ProwatchDTU Stop", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)

        Return bSuccess
    End Function

    ''' <summary>
    ''' Runs the area-occupancy pull only when occupancy is enabled. Otherwise it reports success
    ''' without doing anything.
    ''' </summary>
    Public Overrides Function UpdateOccupancy(sender As Object) As Boolean
        Dim bSuccess As Boolean = True
        Dim sError As String = ""
        If m_bPullOccupancy Then
            bSuccess = UpdateOccupancyFromPW(sError)
            If Not bSuccess Then
                RaiseLoggedEvent("Error updating PW DTU occupancy: " & sError, Logging.LOG_TYPE.ERROR)
            End If
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Each step runs only while every earlier step succeeded, so sError holds the first failure.
    ''' Users are refreshed only for cards changed since the last watermark.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
        RaiseLoggedEvent("UpdatePartialTables ProwatchDTU Start", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
        Dim bSuccess As Boolean = True

        Dim sError As String = ""
        Try
            If bSuccess Then bSuccess = UpdateBadgeTypes("", sError)
            If bSuccess Then bSuccess = UpdateCompanies("", sError)
            If bSuccess Then bSuccess = UpdateZones("", sError)
            If bSuccess Then bSuccess = UpdateReaders("", sError)
            If bSuccess Then bSuccess = UpdateDoors(sError)
            If Not m_bNoGroupsData Then
                If bSuccess Then bSuccess = UpdateGroups("", sError)
            End If
            If bSuccess Then bSuccess = UpdateUserPartialInfo(sError)
            If Not bSuccess Then
                RaiseLoggedEvent("Error During Partial Sync:" & vbNewLine &
                                sError, Logging.LOG_TYPE.ERROR)
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Error in UpdateTables:" & modGeneral.GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)
        End Try
        RaiseLoggedEvent("UpdatePartialTables ProwatchDTU Stop", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
        Return bSuccess
    End Function

    ''' <summary>
    ''' Full sync in dependency order, with companies and badge types first. Doors read back the
    ''' readers and zones stored just before, and cardholders resolve groups and badge types. Photos
    ''' are fetched last, in bulk, only when they are kept outside the user mapping.
    ''' </summary>
    Public Overrides Function UpdateTables(sender As Object) As Boolean
        RaiseLoggedEvent("UpdateTables ProwatchDTU Start", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
        Dim bSuccess As Boolean = True


        Dim sError As String = ""
        Try
            If bSuccess Then bSuccess = UpdateCompanies("", sError)
            If bSuccess Then bSuccess = UpdateBadgeTypes("", sError)
            If bSuccess Then bSuccess = UpdateZones("", sError)
            If bSuccess Then bSuccess = UpdateReaders("", sError)
            If bSuccess Then bSuccess = UpdateDoors(sError)
            If Not m_bNoGroupsData Then
                If bSuccess Then bSuccess = UpdateGroups("", sError)
            End If
            If bSuccess Then bSuccess = UpdateUsersAndBadgesAndPicturesAndGroupsUsers(sError)
            If bSuccess AndAlso m_bPicturesOutsideUsers Then bSuccess = UpdatePictures("", sError)

            If Not bSuccess Then
                RaiseLoggedEvent("Error in UpdateTables for Prowatch DTU: " & sError, Logging.LOG_TYPE.ERROR)
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Error in UpdateTables:" & modGeneral.GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)
        End Try

        RaiseLoggedEvent("UpdateTables ProwatchDTU Stop", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
        Return bSuccess

    End Function
    ''' <summary>
    ''' Shared flag telling callers this manager supports single-list syncs through
    ''' UpdateSingleTable.
    ''' </summary>
    Public Shared Function SupportsCustomSync() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Runs one list's sync without the ordering of UpdateTables, so the lists that one depends on
    ''' should already be current. USERS honours bPartial. The lists with empty cases, including
    ''' SOFTWARE_EVENTS, return False without an error message.
    ''' </summary>
    Public Overrides Function UpdateSingleTable(sender As Object, listName As modDataManagerEnums.LISTS, bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean
        Dim bRet As Boolean = False

        Select Case listName
            Case modDataManagerEnums.LISTS.BADGE_TYPES
                bRet = UpdateBadgeTypes("", sErr)
            Case modDataManagerEnums.LISTS.COMPANIES
                bRet = UpdateCompanies("", sErr)
            Case modDataManagerEnums.LISTS.DOORS
                bRet = UpdateDoors(sErr)

            Case modDataManagerEnums.LISTS.GROUPS
                bRet = UpdateGroups("", sErr)
            Case modDataManagerEnums.LISTS.READERS
                bRet = UpdateReaders("", sErr)

            Case modDataManagerEnums.LISTS.USERS
                If bPartial Then
                    bRet = UpdateUserPartialInfo(sErr)
                Else
                    bRet = UpdateUsersAndBadgesAndPicturesAndGroupsUsers(sErr)
                End If
            Case modDataManagerEnums.LISTS.PICTURES
                bRet = UpdatePictures("", sErr)

            Case modDataManagerEnums.LISTS.ZONES
                bRet = UpdateZones("", sErr)
            Case modDataManagerEnums.LISTS.USERS_ZONES

            Case modDataManagerEnums.LISTS.ACTIVITIES
            Case modDataManagerEnums.LISTS.BADGES
            Case modDataManagerEnums.LISTS.GROUPS_READERS
            Case modDataManagerEnums.LISTS.GROUPS_USERS
                'Do nothing
            Case modDataManagerEnums.LISTS.SOFTWARE_EVENTS
            Case Else
                bRet = False
                sErr = "Single Table Update not supported for " & listName.ToString
        End Select
        Return bRet
    End Function

#Region "Occupancy"
    ''' <summary>
    ''' Asks the service for each local zone's occupants and builds one UserLastZoneData per
    ''' occupant with a known area. The badge is resolved to a local user and the area to a local
    ''' zone. The last-seen reader is the entry reader of the door matching the occupant's logical
    ''' device.
    ''' </summary>
    Private Function UpdateOccupancyFromPW(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = True

        Dim lstUsers As New List(Of BaseData)

        Dim hshtUsersToZones As New Hashtable
        Dim htReadersLocal As New Hashtable
        Dim htDoorsLocal As New Hashtable
        Dim lstBadgesToPull As New List(Of String)
        'First Get the External readers
        Dim conn As Data.Common.DbConnection = Nothing
        Try
            conn = g_dbConn.CreateDbConnection("")
            conn.Open()

            'Fill the Lookup tables
            RaiseLoggedEvent("Filling Lookup Tables for readers and doors ", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
            ' Readers are indexed by local id so an occupant's reader can supply its
            ' timezone_info. Doors are indexed by prefixed external_id, which is the prefix plus
            ' the logical device ID.
            Dim dtReaders = g_dbConn.GetDataRowsBySQL("SELECT * from readers where " & NonNullExternalIDForThisPrefix() & " and deleted_at IS NULL", conn, Nothing, sErr)
            If dtReaders IsNot Nothing Then
                For Each dr As DataRow In dtReaders
                    htReadersLocal.Item(NullToInteger(dr.Item("id"), -1)) = dr
                Next
            End If

            Dim dtDoors = g_dbConn.GetDataRowsBySQL("SELECT * from doors where " & NonNullExternalIDForThisPrefix() & " and deleted_at IS NULL", conn, Nothing, sErr)
            If dtDoors IsNot Nothing Then
                For Each dr As DataRow In dtDoors
                    htDoorsLocal.Item(NullToString(dr.Item("external_id"), "")) = dr
                Next
            End If

            ' m_sOccupantZones is inserted as written. For example, "3,7" gives " AND zones.id IN
            ' (3,7) ".
            Dim sOccupancyZones As String = ""
            If Not String.IsNullOrEmpty(m_sOccupantZones) Then
                sOccupancyZones = " AND zones.id IN (" & m_sOccupantZones & ") "
            End If
            Dim dtActivityZones = g_dbConn.GetDataRowsBySQL("SELECT id, external_id from zones where " & NonNullExternalIDForThisPrefix() & " AND deleted_at IS NULL" & sOccupancyZones, conn, Nothing, sErr)
            If dtActivityZones IsNot Nothing Then
                If dtActivityZones.Count > 0 Then
                    For Each dr As DataRow In dtActivityZones
                        'For each area, get the list of users/readers.
                        RaiseLoggedEvent("Getting Area Occupants for AreaID: " & NullToString(dr.Item("external_id"), ""), Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                        ' The service knows areas by their own AreaID, so the local prefix is
                        ' removed before the call.
                        Dim resultAreaOccupants As PwDtuServiceReference.PwStatusGetAreaOcc = PwDtuServiceClientInstance.GetAreaOccupants(RemoveDMPrefix(NullToString(dr.Item("external_id"), "")))
                        If resultAreaOccupants.TransStatus = PwDtuServiceReference.PwStatus.pwTransStatus.Success Then
                            For Each userOccupied In resultAreaOccupants.Occupants
                                If m_bDebugOccupancy Then
                                    Dim sLogDebugMsg As New StringBuilder
                                    sLogDebugMsg.AppendLine("EventTime:" & CStr(userOccupied.EventTime))
                                    sLogDebugMsg.AppendLine("BadgeID:" & userOccupied.BadgeID)
                                    sLogDebugMsg.AppendLine("CardNumber:" & userOccupied.CardNumber)
                                    sLogDebugMsg.AppendLine("FirstName:" & userOccupied.FirstName)
                                    sLogDebugMsg.AppendLine("MiddleName:" & userOccupied.MiddleName)
                                    sLogDebugMsg.AppendLine("LastName:" & userOccupied.LastName)
                                    sLogDebugMsg.AppendLine("EventID:" & userOccupied.EventID)
                                    If userOccupied.Area Is Nothing Then
                                        sLogDebugMsg.AppendLine("PWArea is Nothing")
                                    Else

                                        sLogDebugMsg.AppendLine("Area.Description:" & userOccupied.Area.Description)
                                        sLogDebugMsg.AppendLine("Area.AreaID:" & userOccupied.Area.AreaID)
                                    End If
                                    RaiseLoggedEvent(sLogDebugMsg.ToString, Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                                End If
                                ' Badges not found locally are still recorded with id -1 and are
                                ' also collected for download after the loop.
                                Dim iUserID As Integer = LookupXPEUser(userOccupied.BadgeID, conn, Nothing)
                                If iUserID <= 0 Then
                                    lstBadgesToPull.Add(userOccupied.BadgeID)
                                    If m_bDebugOccupancy Then
                                        RaiseLoggedEvent("BadgeID Not found in XPE:" & userOccupied.BadgeID, Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                                    End If
                                End If

                                Dim lastXPEZone As New UserLastZoneData
                                lastXPEZone.id = iUserID
                                lastXPEZone.external_id = userOccupied.BadgeID
                                ' Only occupants that come with an AreaID get a record. Their zone
                                ' is set later from hshtUsersToZones, and only when a reader was
                                ' found.
                                If userOccupied.Area IsNot Nothing AndAlso Not String.IsNullOrEmpty(userOccupied.Area.AreaID) Then
                                    'Find the Reader
                                    Dim drEventDoor As DataRow = CType(htDoorsLocal.Item(GetExternalIDPrefix() & userOccupied.LogDevID.ToString), DataRow)
                                    Dim iReaderID As Integer = -1
                                    If drEventDoor IsNot Nothing Then
                                        iReaderID = NullToInteger(drEventDoor.Item("external_entry_reader_id"), -1)
                                    End If

                                    If iReaderID > 0 Then
                                        Dim dtZoneTimestamp As DateTime = userOccupied.EventTime

                                        Dim sTimeZoneID As String = ""
                                        If htReadersLocal.ContainsKey(iReaderID) Then
                                            'next: get the time zone
                                            sTimeZoneID = NullToString(CType(htReadersLocal.Item(iReaderID), DataRow).Item("timezone_info"), "")

                                        End If
                                        If String.IsNullOrEmpty(sTimeZoneID) Then
                                            sTimeZoneID = TimeZoneInfo.Local.Id
                                        End If

                                        ' As in software events, EventTime is read as the reader's
                                        ' local wall clock and converted to UTC, with the
                                        ' machine's zone used when the reader has none.
                                        Dim sourceTimeZone As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(sTimeZoneID)
                                        dtZoneTimestamp = TimeZoneInfo.ConvertTimeToUtc(dtZoneTimestamp, sourceTimeZone)

                                        lastXPEZone.current_zone_timestamp = dtZoneTimestamp
                                        lastXPEZone.last_seen_reader_id = iReaderID
                                        lastXPEZone.last_seen_timestamp = dtZoneTimestamp
                                        'Keep track of all of the Badge ID/External ID's. Only the LATEST Activity Record for each user will make it to the DB
                                        hshtUsersToZones.Item(userOccupied.BadgeID) = userOccupied.Area.AreaID

                                    End If
                                    ' The record is added even when no reader was found. It then
                                    ' keeps id, external_id and timestamps unset and ends up with
                                    ' zone -1 unless the badge was mapped in another area.
                                    lstUsers.Add(lastXPEZone)

                                End If
                            Next
                        Else
                            ' One failed area ends the loop and turns off both the unknown-badge
                            ' download and the final raise.
                            bRet = False
                            sErr = resultAreaOccupants.TransStatusText
                            Exit For
                        End If
                    Next
                End If
            Else
                bRet = False
            End If
            ' Maps each prefixed zone external_id to its local id, which is used to translate
            ' AreaIDs below.
            Dim htActivityZones As Hashtable = GetTableMappingsIntoHashTable("zones", "external_id", False, conn, Nothing)

            ' The connection is closed before the unknown-badge download, so AddMissingCardholders
            ' receives Nothing and makes its own lookups.
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
            'Pull Unknown External Badges
            If bRet AndAlso m_bPullUnknownBadges Then
                If lstBadgesToPull.Count > 0 Then
                    Dim lstOut As New List(Of BaseData)
                    AddMissingCardholders(lstBadgesToPull, lstOut, conn, Nothing, False, True)
                    If lstOut.Count > 0 Then
                        RaiseMessageQueueDataChanged(lstOut)
                    End If
                End If
            End If

            'Update the Occupancy List For ZONEs
            If lstUsers.Count > 0 Then
                Try

                    For Each u As UserLastZoneData In lstUsers
                        ' hshtUsersToZones is keyed by the raw BadgeID, which is also what
                        ' external_id holds here. For example, badge 1001 mapped to area A7, with
                        ' A7 stored locally as zone 12, gets current_zone_id 12. A badge listed in
                        ' several areas keeps the last area seen.
                        If hshtUsersToZones.ContainsKey(u.external_id) Then
                            Dim sZoneExternalID As String = CStr(hshtUsersToZones.Item(u.external_id))

                            If htActivityZones.ContainsKey(GetExternalIDPrefix() & sZoneExternalID) Then
                                u.current_zone_id = CInt(htActivityZones.Item(GetExternalIDPrefix() & sZoneExternalID))
                            Else
                                u.current_zone_id = -1
                            End If
                        Else
                            u.current_zone_id = -1
                        End If
                    Next

                Catch ex As Exception
                    RaiseLoggedEvent("Error Mapping Zones for Badges " & vbNewLine &
                                     modGeneral.GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)
                    bRet = False
                End Try

                If bRet And lstUsers.Count > 0 Then
                    RaiseUsersLastZoneUpdated(lstUsers, True)
                End If
            End If

        Catch ex As Exception
            sErr = ex.Message
            bRet = False
        Finally
            ' Reached on exceptions, when the connection may still be open. On the normal path it
            ' is already Nothing.
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try
        Return bRet
    End Function
#End Region

#Region "Pictures"

    ''' <summary>
    ''' Pages through GetBadgesBlobs 50 badges at a time, starting at page 1. Each page's "Badge
    ''' Photo" blobs are raised as pictures straight away. The loop ends at the first page that
    ''' fails or has no BadgeBlobs, and the result is True if any page succeeded.
    ''' </summary>
    Private Function UpdatePictures(sLastUpdate As String, ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = False
        Dim lstPictures As New List(Of BaseData)

        Dim iPageSize As Integer = 50
        Dim iCurrentPage As Integer = 1
        Dim bRepeat As Boolean = True

        While (bRepeat)
            ' The logged count is the end of the current page, so page 3 logs 150.
            RaiseLoggedEvent("Getting " & CStr(iPageSize) & " BadgesBlobs " & CStr(iCurrentPage * iPageSize), Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
            Dim result As PwDtuServiceReference.PwStatusGetBadgeBlobs = PwDtuServiceClientInstance.GetBadgesBlobs(iPageSize, iCurrentPage)

            If result.TransStatus = PwDtuServiceReference.PwStatus.pwTransStatus.Success AndAlso result.BadgeBlobs IsNot Nothing Then

                bSuccess = True
                For Each bb As PwDtuServiceReference.PwBadgeBlobs In result.BadgeBlobs
                    If bb IsNot Nothing AndAlso bb.Blobs IsNot Nothing AndAlso bb.Blobs.Count > 0 Then
                        For Each b As PwDtuServiceReference.PwBlob In bb.Blobs
                            ' Only blobs whose type description is exactly "Badge Photo" become
                            ' pictures, keyed by the prefixed BadgeID to match the user.
                            If b.BlobType.Description = "Badge Photo" Then
                                Dim pic As New PictureData
                                pic.external_id = GetExternalIDPrefix() & bb.BadgeID
                                pic.picture = b.BlobValue
                                lstPictures.Add(pic)
                            End If
                        Next
                    End If
                Next
                If lstPictures.Count > 0 Then
                    RaisePicturesUpdated(lstPictures)
                    lstPictures.Clear()
                End If
            Else
                bRepeat = False
            End If
            iCurrentPage += 1
        End While

        If lstPictures.Count > 0 Then
            RaisePicturesUpdated(lstPictures)
            lstPictures.Clear()
        End If


        Return bSuccess
    End Function
#End Region


#Region "LogDevs/Readers"
    ''' <summary>
    ''' Fetches logical devices, either all of them or per configured hardware class, filters them
    ''' by name and maps each reader-type hardware item to a ReaderData. It raises updates for
    ''' everything mapped and raises removals only after full success.
    ''' </summary>
    Private Function UpdateReaders(sLastUpdate As String, ByRef sErr As String) As Boolean

        Dim bReturn As Boolean = False
        Dim lstReaders As New List(Of BaseData)
        Dim lstReaders_DataService_LogDevice As New List(Of PwDtuServiceReference.PwLogDev)

        Dim bFilterListByHWClass As Boolean = False
        Dim lstHardwareClasses() As String = Nothing
        If Not String.IsNullOrEmpty(m_sReaderHardwareClasses) Then
            bFilterListByHWClass = True
            lstHardwareClasses = m_sReaderHardwareClasses.Split(",")
        Else
            ' A placeholder single entry so the loop below runs exactly once and calls
            ' GetLogicalDevicesAll. Its text is never sent.
            lstHardwareClasses = New String() {"TEST"}
        End If

        For Each sHardwareClass As String In lstHardwareClasses
            Try

                Dim resultGetAllLogDevices As PwDtuServiceReference.PwStatusGetLogDevices = Nothing
                If bFilterListByHWClass Then
                    resultGetAllLogDevices = PwDtuServiceClientInstance.GetLogDevsByHWClass(sHardwareClass, True)
                Else
                    resultGetAllLogDevices = PwDtuServiceClientInstance.GetLogicalDevicesAll(True)
                End If

                'Good practice To check failed status
                If resultGetAllLogDevices.TransStatus = PwDtuServiceReference.PwStatus.pwTransStatus.Success Then
                    If resultGetAllLogDevices.LogDevices IsNot Nothing Then
                        RaiseLoggedEvent("Returned " & CStr(resultGetAllLogDevices.LogDevices.Length) & " Devices", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)

                        For Each ld As PwDtuServiceReference.PwLogDev In resultGetAllLogDevices.LogDevices
                            'Apply name filter
                            If String.IsNullOrEmpty(m_sReadersNameFilter) OrElse ld.Description.Contains(m_sReadersNameFilter) Then
                                If Not String.IsNullOrEmpty(m_sReadersNameFilter) Then
                                    If ld.Description.Contains(m_sReadersNameFilter) Then
                                        lstReaders_DataService_LogDevice.Add(ld)
                                    End If
                                Else
                                    lstReaders_DataService_LogDevice.Add(ld)
                                End If
                            End If
                        Next
                    End If

                    bReturn = True ''Everything went as expected. So we set our return value as True.
                Else
                    bReturn = False
                    sErr = resultGetAllLogDevices.TransStatusText
                End If
            Catch ex As Exception
                sErr = modGeneral.GetExceptionText(ex, 25)
                bReturn = False

            End Try




            ' A failed class stops the loop and skips removal detection, but readers mapped from
            ' earlier classes are still raised as updated below.
            If bReturn = False Then
                RaiseLoggedEvent("Failed to get reader Types " & vbNewLine & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.WARNING) ''I don't think this should be a LOG_ERROR for our purposes.
                bReturn = False
                Exit For
            Else
                Try
                    RaiseLoggedEvent("Processing PWLogDev: " & CStr(lstReaders_DataService_LogDevice.Count), Ralvaria.Utilities.Logging.LOG_TYPE.WARNING)
                    For Each ld In lstReaders_DataService_LogDevice
                        If m_bDebugLogDevInfo Then
                            RaiseLoggedEvent(PrintLogDev(ld), Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                        End If
                        Dim lstReaderData As List(Of BaseData) = MapProwatchDTUReader(ld)
                        If lstReaderData IsNot Nothing AndAlso lstReaderData.Count > 0 Then
                            For Each b In lstReaderData
                                lstReaders.Add(b)
                            Next
                        End If
                    Next

                    RaiseLoggedEvent(CStr(lstReaders.Count) & " PWLogDev Added " & vbNewLine & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                    bReturn = True
                Catch ex As Exception
                    RaiseLoggedEvent("Error downloading PWLogDev " & vbNewLine & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
                    bReturn = False
                    Exit For
                End Try
            End If
        Next


        If bReturn Then
            ' Removal detection runs only on a full update (empty sLastUpdate). Every caller in
            ' this class passes "".
            If sLastUpdate = "" Then
                'look for deleted items
                Dim lstRemovedHubs As List(Of BaseData) = GetDeletedRecords("readers", lstReaders, True, Nothing)
                If lstRemovedHubs.Count > 0 Then
                    RaiseReadersRemoved(lstRemovedHubs)
                End If
            End If
        End If
        If lstReaders.Count > 0 Then
            RaiseReadersUpdated(lstReaders)
        End If
        Return bReturn
    End Function
    ''' <summary>
    ''' Makes one reader per hardware item of Reader type. For example, LogDevID L1 with HardwareID
    ''' H9 gets external_id prefix + "L1:H9". external_data holds H9, which software events match
    ''' on, and external_data_2 the device type that decides main or secondary. Returns Nothing when
    ''' there are no readers.
    ''' </summary>
    Private Function MapProwatchDTUReader(pw As PwDtuServiceReference.PwLogDev) As List(Of BaseData)
        Dim lstReader As New List(Of BaseData)

        If pw.LogDevHardware IsNot Nothing AndAlso pw.LogDevHardware.Length > 0 Then
            For Each pwhdwr In pw.LogDevHardware

                If pwhdwr.HardwareType = PwDtuServiceReference.PwDeviceTypepwCategory.Reader Then
                    Dim newReader As New ReaderData()
                    newReader.external_id = GetExternalIDPrefix() & pw.LogDevID & ":" & pwhdwr.HardwareID
                    newReader.external_data = pwhdwr.HardwareID

                    newReader.name = pwhdwr.HardwareDesc
                    'Add into DB. external_data2 is Reader Type
                    newReader.external_data_2 = pwhdwr.DeviceTypeDesc


                    lstReader.Add(newReader)
                End If
            Next

        End If
        If lstReader.Count = 0 Then
            Return Nothing
        Else
            Return lstReader
        End If
    End Function
#End Region

#Region "Clear Codes/Groups"
    ''' <summary>
    ''' Syncs clearance codes as groups and, per code, its logical devices as group-reader links.
    ''' Groups are raised before the links are built, so the groups mapping read afterwards includes
    ''' them.
    ''' </summary>
    Private Function UpdateGroups(sLastUpdate As String, ByRef sErr As String) As Boolean

        Dim bReturn As Boolean = False
        Dim lstGroups As New List(Of BaseData)
        Dim lstGroupReaders As New List(Of BaseData)
        Dim lstClearCodes As New List(Of PwDtuServiceReference.PwClearCode)
        Dim lstClearCodesLD As New List(Of PwDtuServiceReference.PwClearCodeLD)

        Try
            Dim resultGetClearCodes As PwDtuServiceReference.PwStatusGetClearCodes = PwDtuServiceClientInstance().GetClearanceCodes()


            If resultGetClearCodes IsNot Nothing AndAlso resultGetClearCodes.ClearCodes IsNot Nothing AndAlso resultGetClearCodes.TransStatus = PwDtuServiceReference.PwStatus.pwTransStatus.Success Then

                For Each cc As PwDtuServiceReference.PwClearCode In resultGetClearCodes.ClearCodes
                    'Apply name filter
                    If String.IsNullOrEmpty(m_sClearanceCodesNameFilter) OrElse cc.Description.Contains(m_sClearanceCodesNameFilter) Then

                        If cc IsNot Nothing Then
                            lstClearCodes.Add(cc)

                            ' A second service call per kept clearance code collects the logical
                            ' devices that code covers.
                            Dim resultClearcodeLDs As PwDtuServiceReference.PwStatusGetClearCodesLD = PwDtuServiceClientInstance.GetClearanceCodesLD(cc.ClearCodeID)
                            If resultClearcodeLDs IsNot Nothing AndAlso resultClearcodeLDs.LogDevices IsNot Nothing AndAlso resultClearcodeLDs.TransStatus = PwDtuServiceReference.PwStatus.pwTransStatus.Success Then
                                For Each ccLD As PwDtuServiceReference.PwClearCodeLD In resultClearcodeLDs.LogDevices
                                    If ccLD IsNot Nothing Then
                                        lstClearCodesLD.Add(ccLD)
                                    End If
                                Next
                                bReturn = True
                            Else
                                bReturn = False
                                If resultClearcodeLDs IsNot Nothing Then
                                    sErr = resultClearcodeLDs.TransStatusText
                                Else
                                    sErr = "Empty Result for clearcode: " & cc.ClearCodeID
                                End If
                            End If
                        End If
                    End If
                Next

                bReturn = True ''Everything went as expected. So we set our return value as True.
            Else

                bReturn = False
                If resultGetClearCodes IsNot Nothing Then
                    sErr = resultGetClearCodes.TransStatusText
                Else
                    sErr = "Empty Result from GetClearanceCodes"
                End If
            End If
        Catch ex As Exception
            sErr = modGeneral.GetExceptionText(ex, 25)
            bReturn = False
        End Try

        If bReturn = False Then
            'Do NOT remove all rows from DB that are existing - Just exit the routine.
            RaiseLoggedEvent("Failed to get badge Types " & vbNewLine & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.WARNING) ''I don't think this should be a LOG_ERROR for our purposes.
        Else
            ' Only codes that passed the name filter become groups, so filtered-out codes are
            ' absent from the list given to removal detection.
            For Each bt In lstClearCodes
                Dim o = MapProwatchDTUGroup(bt)
                If Not o Is Nothing Then
                    lstGroups.Add(o)
                End If
            Next
        End If

        If bReturn Then
            If sLastUpdate = "" Then
                'look for deleted items
                Dim lstRemovedGroups As List(Of BaseData) = GetDeletedRecords("groups", lstGroups, True, Nothing)
                If lstRemovedGroups.Count > 0 Then
                    RaiseGroupsRemoved(lstRemovedGroups)
                End If
            End If
        End If

        If lstGroups.Count > 0 Then
            RaiseGroupsUpdated(lstGroups)
        End If

        Dim conn As Data.Common.DbConnection = Nothing
        Try
            conn = g_dbConn.CreateDbConnection("")
            conn.Open()
            ' Prefixed group external_id to local id, read after RaiseGroupsUpdated so that new
            ' groups are included.
            Dim ht As Hashtable = GetTableMappingsIntoHashTable("groups", "external_id", False, conn, Nothing)
            'Find the Groups->Reader Mapping
            For Each LD In lstClearCodesLD
                Dim lstGroupsReaders As List(Of GroupReaderData) = MapProwatchDTUGroupsReaders(LD, ht, conn)
                If lstGroupsReaders IsNot Nothing AndAlso lstGroupsReaders.Count > 0 Then
                    lstGroupReaders.AddRange(lstGroupsReaders)
                End If
            Next

        Catch ex As Exception
            bReturn = False
            RaiseLoggedEvent("Error mapping PwClearCodeLD " & vbNewLine & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        Finally
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try


        ' Group-reader removal detection needs both phases to succeed. A mapping exception leaves
        ' bReturn False and skips it.
        If bReturn Then
            If sLastUpdate = "" Then
                'look for deleted items
                Dim lstRemovedGroups As List(Of BaseData) = GetDeletedRecords("groups_readers", lstGroupReaders, True, Nothing)
                If lstRemovedGroups.Count > 0 Then
                    RaiseGroupsReadersRemoved(lstRemovedGroups)
                End If
            End If


        End If

        If lstGroupReaders.Count > 0 Then
            RaiseGroupsReadersUpdated(lstGroupReaders)
        End If

        Return bReturn

    End Function
    ''' <summary>
    ''' Maps one clearance code to a group keyed by the prefixed ClearCodeID. Returns Nothing if
    ''' reading the code throws.
    ''' </summary>
    Private Function MapProwatchDTUGroup(pw As PwDtuServiceReference.PwClearCode) As GroupData

        Dim group As New GroupData()

        Try
            group.external_id = GetExternalIDPrefix() & pw.ClearCodeID

            group.name = pw.Description
        Catch ex As Exception
            RaiseLoggedEvent("Error in Mapping PW DTU Group: " & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
            Return Nothing
        End Try


        Return group
    End Function
    ''' <summary>
    ''' Links every local reader of the code's logical device to the group. Reader external ids are
    ''' prefix plus LogDevID plus ":" plus HardwareID, so the LIKE pattern prefix plus LogDevID plus
    ''' "%" picks them up.
    ''' </summary>
    Private Function MapProwatchDTUGroupsReaders(pw As PwDtuServiceReference.PwClearCodeLD, htGroups As Hashtable, conn As Data.Common.DbConnection) As List(Of GroupReaderData)

        Dim lstGroupReaders As New List(Of GroupReaderData)

        'Look up the Reader Local ID
        Dim lstParams As New List(Of Data.Common.DbParameter)
        lstParams.Add(g_dbConn.NewDbParameter("external_id_pattern", DbType.String, GetExternalIDPrefix() & pw.LogDev.LogDevID & "%"))
        Dim sErr As String = ""
        Dim dt As DataTable = g_dbConn.GetDataTableBySQL("SELECT * from readers where deleted_at IS NULL AND external_id LIKE @external_id_pattern", lstParams, conn, Nothing, sErr)
        If dt Is Nothing Then
            ' A database error is rethrown so UpdateGroups' Catch marks the whole group-reader
            ' phase as failed.
            Throw New Exception(sErr)
        End If
        If dt IsNot Nothing Then
            For Each drReader As DataRow In dt.Rows
                Dim gr As New GroupReaderData()
                ' The link id is the reader's external_id, an underscore and the ClearCodeID. A
                ' code with no local group gives group_id 0, because CInt(Nothing) is 0.
                gr.external_id = NullToString(drReader.Item("external_id"), "") & "_" & pw.ClearCodeID
                gr.group_id = CInt(htGroups.Item(GetExternalIDPrefix() & pw.ClearCodeID))

                gr.reader_id = NullToInteger(drReader.Item("id"), -1)

                lstGroupReaders.Add(gr)
            Next
        End If


        Return lstGroupReaders
    End Function
#End Region

#Region "Companies"
    ''' <summary>
    ''' Follows the same pattern as the badge type and zone syncs. It fetches everything, maps it
    ''' and raises updates, and runs removal detection only when both steps succeeded. A service
    ''' failure therefore never removes existing companies.
    ''' </summary>
    Private Function UpdateCompanies(sLastUpdate As String, ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = False
        Dim lstCompanies As New List(Of BaseData)
        Dim lstPWCompanies As New List(Of PwDtuServiceReference.PwCompany)

        Try
            Dim resultGetADCompanies As PwDtuServiceReference.PwStatusGetCompanies = PwDtuServiceClientInstance().GetCompanies()

            If resultGetADCompanies.TransStatus = PwDtuServiceReference.PwStatus.pwTransStatus.Success Then
                For Each pwadcompany As PwDtuServiceReference.PwCompany In resultGetADCompanies.Companies
                    lstPWCompanies.Add(pwadcompany)
                Next

                bSuccess = True
            Else
                bSuccess = False
                sErr = resultGetADCompanies.TransStatusText
            End If

        Catch ex As Exception
            bSuccess = False
            sErr = modGeneral.GetExceptionText(ex, 25)
        End Try

        If Not bSuccess Then
            RaiseLoggedEvent("Failed to get company " & vbNewLine & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.WARNING) ''I don't think this should be a LOG_ERROR for our purposes.
        Else
            Try
                For Each pwCompany In lstPWCompanies
                    Dim o = MapProwatchDTUCompany(pwCompany)
                    If Not o Is Nothing Then
                        lstCompanies.Add(o)
                    End If
                Next
                RaiseLoggedEvent(CStr(lstCompanies.Count) & " PWCompany Added " & vbNewLine & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.WARNING)
                bSuccess = True
            Catch ex As Exception
                RaiseLoggedEvent("Error downloading PWCompany " & vbNewLine & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
            End Try
        End If

        If bSuccess Then
            If sLastUpdate = "" Then
                'look for deleted items
                Dim lstRemovedBadges As List(Of BaseData) = GetDeletedRecords("companies", lstCompanies, True, Nothing)
                If lstRemovedBadges.Count > 0 Then
                    RaiseCompaniesRemoved(lstRemovedBadges)
                End If
            End If
        End If

        If lstCompanies.Count > 0 Then
            RaiseCompaniesUpdated(lstCompanies)
        End If

        Return bSuccess

    End Function
    ''' <summary>
    ''' A company is keyed by the prefixed CompanyID and named from its description.
    ''' </summary>
    Private Function MapProwatchDTUCompany(pw As PwDtuServiceReference.PwCompany) As CompanyData


        Dim company As New CompanyData()

        company.external_id = GetExternalIDPrefix() & pw.CompanyID

        company.name = pw.Description

        Return company
    End Function
#End Region

#Region "Areas/Doors"

    ''' <summary>
    ''' Builds or extends the door for one area logical device. Returns Nothing unless the device is
    ''' In or Out and has a main reader. Sets bFound when the door is already in lstDoors, so the
    ''' caller does not add it twice; that door is updated in place.
    ''' </summary>
    Private Function MapProwatchDTUDoor(lstDoors As List(Of BaseData), htzones As Hashtable, lstReaders As List(Of ReaderData), ByRef bFound As Boolean,
                                        ld As PwDtuServiceReference.PwAreaLogDev) As DoorData

        If Not (ld.InOut = PwDtuServiceReference.PwAreaLogDev.pwInOutReader.In Or ld.InOut = PwDtuServiceReference.PwAreaLogDev.pwInOutReader.Out) Then
            Return Nothing
        End If
        If ld.LogDev Is Nothing OrElse String.IsNullOrEmpty(ld.LogDev.LogDevID) Then
            Return Nothing
        End If

        Dim door As DoorData = Nothing
        Dim readerMain As ReaderData = Nothing
        Dim readerSecondary As ReaderData = Nothing

        ' Readers belong to the device when their unprefixed external_id starts with the LogDevID.
        ' Device types listed in m_lstSecondaryReaders make a reader secondary, and any other type
        ' makes it main.
        For Each reader As ReaderData In lstReaders
            If RemoveDMPrefix(reader.external_id).StartsWith(ld.LogDev.LogDevID) Then
                'Compare the Secondary Readers
                If m_lstSecondaryReaders.Contains(reader.external_data_2) Then
                    readerSecondary = reader
                Else
                    readerMain = reader
                End If
                If readerMain IsNot Nothing AndAlso readerSecondary IsNot Nothing Then
                    Exit For
                End If
            End If
        Next
        'Only return a Door if a MAIN reader is found
        If readerMain Is Nothing Then
            Return Nothing
        Else
            'Find the door that contains the logdevID
            bFound = False
            ' A logical device listed under several areas returns the same DoorData each time, so
            ' zones and readers fill in across calls.
            For Each doorLatest As DoorData In lstDoors
                If RemoveDMPrefix(doorLatest.external_id) = ld.LogDev.LogDevID Then
                    door = doorLatest
                    bFound = True
                End If
            Next
            ' A new door is named after the device description plus " Door". Its external_data and
            ' paired_external_data carry the main and secondary hardware IDs that software events
            ' match on.
            If Not bFound Then
                door = New DoorData()
                door.name = ld.LogDev.Description & " Door"
                door.external_id = GetExternalIDPrefix() & ld.LogDev.LogDevID
                door.external_data = readerMain.external_data
                If readerSecondary IsNot Nothing Then
                    door.paired_external_data = readerSecondary.external_data
                End If
            End If


            ' A single-reader door has only an entry reader. An In listing sets zone_2 from the
            ' area and an Out listing sets zone_1.
            If readerSecondary Is Nothing Then

                door.external_entry_reader_id = readerMain.id
                If ld.InOut = PwDtuServiceReference.PwAreaLogDev.pwInOutReader.In Then
                    ' htzones is indexed by the prefixed AreaID. An area with no local mapping gives
                    ' CInt(Nothing) = 0, which UpdateDoors later replaces with the default outside
                    ' zone when one is set.
                    door.zone_2_id = CInt(htzones(GetExternalIDPrefix() & ld.AreaID))
                Else
                    door.zone_1_id = CInt(htzones(GetExternalIDPrefix() & ld.AreaID))
                End If
            Else
                ' A paired door fills only unset fields. For example, an In listing for a zone-5
                ' area gives exit = secondary, entry = main and zone_2 = 5. A later Out listing
                ' for a zone-3 area keeps the readers and sets zone_1 = 3, because 3 differs from
                ' zone_2.
                If ld.InOut = PwDtuServiceReference.PwAreaLogDev.pwInOutReader.In Then
                    If door.external_exit_reader_id <= 0 Then
                        door.external_exit_reader_id = readerSecondary.id
                    End If
                    If door.external_entry_reader_id <= 0 Then
                        door.external_entry_reader_id = readerMain.id
                    End If
                    If door.zone_2_id <= 0 Then
                        door.zone_2_id = CInt(htzones(GetExternalIDPrefix() & ld.AreaID))
                    End If
                Else
                    If door.external_exit_reader_id <= 0 Then
                        door.external_exit_reader_id = readerMain.id
                    End If
                    If door.external_entry_reader_id <= 0 Then
                        door.external_entry_reader_id = readerSecondary.id
                    End If
                    If door.zone_1_id <= 0 AndAlso htzones(GetExternalIDPrefix() & ld.AreaID) <> door.zone_2_id Then
                        door.zone_1_id = CInt(htzones(GetExternalIDPrefix() & ld.AreaID))
                    End If

                End If
            End If

            Return door
        End If
    End Function
#Region "Zones"

    ''' <summary>
    ''' Loads existing zone rows so matched areas keep their stored flags, then maps every area that
    ''' passes the name filter. Removal detection runs only when the fetch and the mapping both
    ''' succeeded.
    ''' </summary>
    Private Function UpdateZones(sLastUpdate As String, ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = False
        Dim lstZones As New List(Of BaseData)
        Dim lstPWZones As New List(Of PwDtuServiceReference.PwArea)
        Dim htZonesLocal As New Hashtable

        Try
            'First Grab the local zones from the database 
            Dim dr = g_dbConn.GetDataRowsBySQL("SELECT * from zones where external_id IS NOT NULL and deleted_at IS NULL", Nothing, Nothing, sErr)
            If dr IsNot Nothing Then
                For Each row As DataRow In dr
                    htZonesLocal.Item(NullToString(row.Item("external_id"), "")) = row
                Next
            End If


            ' Called with False. UpdateDoors calls GetAreas(True) and reads LogDevs from the
            ' result.
            Dim resultGetAreas As PwDtuServiceReference.PwStatusGetAreas = PwDtuServiceClientInstance().GetAreas(False)
            If resultGetAreas.TransStatus = PwDtuServiceReference.PwStatus.pwTransStatus.Success Then
                For Each pwArea As PwDtuServiceReference.PwArea In resultGetAreas.Areas
                    'Apply name filter
                    If String.IsNullOrEmpty(m_sAreaNameFilter) OrElse pwArea.Description.Contains(m_sAreaNameFilter) Then
                        lstPWZones.Add(pwArea)
                    End If
                Next

                bSuccess = True
            Else
                bSuccess = False
                sErr = resultGetAreas.TransStatusText
            End If

        Catch ex As Exception
            bSuccess = False
            sErr = modGeneral.GetExceptionText(ex, 25)
        End Try

        If Not bSuccess Then
            RaiseLoggedEvent("Failed to get badge Types " & vbNewLine & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.WARNING) ''I don't think this should be a LOG_ERROR for our purposes.
        Else
            Try
                For Each pwArea In lstPWZones
                    'Map with the local dictionary
                    Dim o = MapProwatchDTUZone(pwArea, htZonesLocal)
                    If Not o Is Nothing Then
                        lstZones.Add(o)
                    End If
                Next

                RaiseLoggedEvent(CStr(lstZones.Count) & " PWArea Added " & vbNewLine & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.WARNING)
                bSuccess = True
            Catch ex As Exception
                RaiseLoggedEvent("Error downloading PWArea " & vbNewLine & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
            End Try
        End If

        If bSuccess Then
            If sLastUpdate = "" Then
                'look for deleted items
                Dim lstRemovedZones As List(Of BaseData) = GetDeletedRecords("zones", lstZones, True, Nothing)
                If lstRemovedZones.Count > 0 Then
                    RaiseZonesRemoved(lstRemovedZones)
                End If
            End If
        End If

        If lstZones.Count > 0 Then
            RaiseZonesUpdated(lstZones)
        End If

        Return bSuccess
    End Function
#End Region

    ''' <summary>
    ''' Builds doors from the logical devices listed under each area. It relies on readers already
    ''' stored locally, which is why the sync chains run UpdateReaders first. Removal detection
    ''' always runs on success.
    ''' </summary>
    Private Function UpdateDoors(ByRef sErr As String) As Boolean
        If Not m_bUseProwatchDoors Then Return True

        Dim bSuccess As Boolean = False
        Dim lstDoors As New List(Of BaseData)
        Dim lstPWAreas As New List(Of PwDtuServiceReference.PwArea)
        Dim lstReaders As New List(Of ReaderData)

        Try
            RaiseLoggedEvent("Getting Local XPE Readers for Mapping Doors", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
            Dim dtReaders = g_dbConn.GetDataRowsBySQL("SELECT * from readers where external_id IS NOT NULL and deleted_at IS NULL", Nothing, Nothing, sErr)
            If dtReaders Is Nothing Then
                ' A failed reader read becomes an exception so the Catch below reports it through
                ' sErr.
                Throw New Exception(sErr)
            End If
            If dtReaders IsNot Nothing AndAlso dtReaders.Count > 0 Then
                For Each dr As DataRow In dtReaders
                    lstReaders.Add(New ReaderData(dr))
                Next
            End If

            RaiseLoggedEvent("Calling GetAreas(True) on DTU API", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
            Dim resultGetAreas As PwDtuServiceReference.PwStatusGetAreas = PwDtuServiceClientInstance().GetAreas(True)
            If resultGetAreas.TransStatus = PwDtuServiceReference.PwStatus.pwTransStatus.Success Then
                For Each pwArea As PwDtuServiceReference.PwArea In resultGetAreas.Areas
                    'Apply name filter
                    If String.IsNullOrEmpty(m_sAreaNameFilter) OrElse pwArea.Description.Contains(m_sAreaNameFilter) Then
                        lstPWAreas.Add(pwArea)
                    End If
                Next

                bSuccess = True
            Else
                bSuccess = False
                sErr = resultGetAreas.TransStatusText
            End If

        Catch ex As Exception
            bSuccess = False
            sErr = modGeneral.GetExceptionText(ex, 25)
        End Try

        If Not bSuccess Then
            RaiseLoggedEvent("Failed to get badge Types " & vbNewLine & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.WARNING) ''I don't think this should be a LOG_ERROR for our purposes.
        Else
            Try
                ' Prefixed zone external_id to local id, used by MapProwatchDTUDoor to set the
                ' zones on each side of a door.
                Dim htZones As Hashtable = GetTableMappingsIntoHashTable("zones", "external_id", False, Nothing, Nothing)
                For Each pwArea In lstPWAreas
                    If pwArea.LogDevs IsNot Nothing AndAlso pwArea.LogDevs.Count > 0 Then
                        'Create Doors

                        For Each ld As PwDtuServiceReference.PwAreaLogDev In pwArea.LogDevs
                            If m_bDebugLogDevInfo Then
                                RaiseLoggedEvent("AreaLogDev: " & PrintAreaLogDev(ld), Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                            End If
                            'Map with the local dictionary
                            Dim blnFound As Boolean = False
                            Dim door As DoorData = MapProwatchDTUDoor(lstDoors, htZones, lstReaders, blnFound, ld)
                            ' Only doors that are new in this pass are added. Found doors were
                            ' already changed in place.
                            If door IsNot Nothing AndAlso blnFound = False Then
                                lstDoors.Add(door)
                            End If
                        Next
                    End If
                Next

                RaiseLoggedEvent(CStr(lstDoors.Count) & " PWArea.LogDevs as Doors Added " & vbNewLine & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.WARNING)
                bSuccess = True
            Catch ex As Exception
                RaiseLoggedEvent("Error downloading PWArea.LogDevs as Doors " & vbNewLine &
                                 modGeneral.GetExceptionText(ex, 25), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
                bSuccess = False
            End Try
        End If

        If bSuccess Then
            Dim lstRemovedDoors As List(Of BaseData) = GetDeletedRecords("doors", lstDoors, True, Nothing)
            If lstRemovedDoors.Count > 0 Then
                RaiseDoorsRemoved(lstRemovedDoors)
            End If
            ' Doors with an unresolved side get the default outside zone. For example, with
            ' default 4, a door with zone_1 0 and zone_2 9 ends with zone_1 4.
            If m_iDefaultOutsideZoneIDForOccupancy > 0 Then
                'Map Each Door
                For Each d As DoorData In lstDoors
                    If d.zone_1_id <= 0 Then
                        d.zone_1_id = m_iDefaultOutsideZoneIDForOccupancy
                    End If
                    If d.zone_2_id <= 0 Then
                        d.zone_2_id = m_iDefaultOutsideZoneIDForOccupancy
                    End If
                Next
            End If

            If lstDoors.Count > 0 Then
                RaiseDoorsUpdated(lstDoors)
            End If
        End If
        Return bSuccess

    End Function

    ''' <summary>
    ''' Debug text for one area logical device, logged only when m_bDebugLogDevInfo is set. AreaID
    ''' is written at both the start and the end.
    ''' </summary>
    Private Function PrintAreaLogDev(ld As PwDtuServiceReference.PwAreaLogDev) As String
        Dim s As String = ""


        s &= "AreaID: " & ld.AreaID & vbNewLine
        s &= "InOut: " & CStr(ld.InOut) & vbNewLine

        If ld.LogDev IsNot Nothing Then
            s &= PrintLogDev(ld.LogDev)
        Else
            s &= "LogDev: NULL" & vbNewLine
        End If


        s &= "ExtensionData: " & ld.ExtensionData.ToString & vbNewLine

        s &= "AreaID: " & ld.AreaID & vbNewLine
        Return s
    End Function

    ''' <summary>
    ''' Debug text for a logical device, printing only the members that are not Nothing. Non-reader
    ''' hardware items print just their type description and do not advance i, so the numbering
    ''' counts reader items only.
    ''' </summary>
    Private Function PrintLogDev(ld As PwDtuServiceReference.PwLogDev) As String
        Dim s As String = ""

        If ld.Description IsNot Nothing Then
            s &= "Description: " & ld.Description & vbNewLine
        End If

        If ld.HWClass IsNot Nothing Then
            If ld.HWClass.Description IsNot Nothing Then
                s &= "HWClass.Description: " & ld.HWClass.Description & vbNewLine
            End If
            If ld.HWClass.HWClassID IsNot Nothing Then
                s &= "HWClass.HWClassID: " & ld.HWClass.HWClassID & vbNewLine
            End If
        End If

        If ld.HWTemplate IsNot Nothing Then
            If ld.HWTemplate.Description IsNot Nothing Then
                s &= "HWTemplate.Description: " & ld.HWTemplate.Description & vbNewLine
            End If
            If ld.HWTemplate.HWTemplateID IsNot Nothing Then
                s &= "HWTemplate.HWTemplateID: " & ld.HWTemplate.HWTemplateID & vbNewLine
            End If
        End If

        If ld.Location IsNot Nothing Then
            s &= "Location: " & ld.Location & vbNewLine
        End If

        If ld.LogDevHardware IsNot Nothing Then
            Dim i As Integer = 0
            For Each hw In ld.LogDevHardware
                If hw.HardwareType <> PwDtuServiceReference.PwDeviceTypepwCategory.Reader Then
                    s &= "(skipping non Reader) LogDevHardware." & i & ".DeviceTypeDesc: " & hw.DeviceTypeDesc & vbNewLine
                    Continue For

                End If
                If hw.DeviceTypeDesc IsNot Nothing Then
                    s &= "LogDevHardware." & i & ".DeviceTypeDesc: " & hw.DeviceTypeDesc & vbNewLine
                End If
                If hw.DeviceTypeID IsNot Nothing Then
                    s &= "LogDevHardware." & i & ".DeviceTypeID: " & hw.DeviceTypeID & vbNewLine
                End If
                If hw.HardwareDesc IsNot Nothing Then
                    s &= "LogDevHardware." & i & ".HardwareDesc: " & hw.HardwareDesc & vbNewLine
                End If
                If hw.HardwareID IsNot Nothing Then
                    s &= "LogDevHardware." & i & ".HardwareID: " & hw.HardwareID & vbNewLine
                End If

                s &= "LogDevHardware." & i & ".HardwareType: " & hw.HardwareType.ToString & vbNewLine

                If hw.LogDevID IsNot Nothing Then
                    s &= "LogDevHardware." & i & ".LogDevID: " & hw.LogDevID & vbNewLine
                End If
                i += 1
            Next
        End If

        If ld.LogDevID IsNot Nothing Then
            s &= "LogDevID: " & ld.LogDevID & vbNewLine
        End If

        If ld.Panel IsNot Nothing Then
            If ld.Panel.Description IsNot Nothing Then
                s &= "Panel.Description: " & ld.Panel.Description & vbNewLine
            End If
            If ld.Panel.Location IsNot Nothing Then
                s &= "Panel.Location: " & ld.Panel.Location & vbNewLine
            End If
            If ld.Panel.TimeZones IsNot Nothing Then
                Dim i As Integer = 0
                For Each tz In ld.Panel.TimeZones

                    If tz.Description IsNot Nothing Then
                        s &= "Panel.Timezones." & i & ".Description: " & tz.Description & vbNewLine
                    End If
                    If tz.TimeZoneID IsNot Nothing Then
                        s &= "Panel.Timezones." & i & ".TimeZoneID: " & tz.TimeZoneID & vbNewLine
                    End If
                    i += 1
                Next
            End If
        End If
        If ld.Site IsNot Nothing Then
            If ld.Site.Description IsNot Nothing Then
                s &= "Site.Description: " & ld.Site.Description & vbNewLine
            End If
        End If


        s &= "ExtensionData: " & ld.ExtensionData.ToString & vbNewLine
        Return s
    End Function

    ''' <summary>
    ''' Finds the local row by the area's AreaID as the key. A found row supplies the existing zone
    ''' values, and a new zone is marked outside when m_bAssumeZonesOutside is set. Either way the
    ''' prefixed external id and the name are overwritten.
    ''' </summary>
    Private Function MapProwatchDTUZone(pw As PwDtuServiceReference.PwArea, htZones As Hashtable) As ZoneData

        Dim zone As ZoneData = Nothing

        If htZones.ContainsKey(pw.AreaID) Then
            zone = New ZoneData(CType(htZones.Item(pw.AreaID), DataRow))
        Else
            zone = New ZoneData()
            If m_bAssumeZonesOutside Then
                zone.is_hazard_area = False
                zone.is_muster_point = False
                zone.zone_outside = True
            End If
        End If

        zone.external_id = GetExternalIDPrefix() & pw.AreaID
        zone.name = pw.Description

        Return zone
    End Function

    ''' <summary>
    ''' Same fetch, map and guarded-removal pattern as UpdateCompanies, applied to badge types.
    ''' </summary>
    Private Function UpdateBadgeTypes(sLastUpdate As String, ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = False
        Dim lstBadgeTypes As New List(Of BaseData)
        Dim lstPWBadgeTypes As New List(Of PwDtuServiceReference.PwBadgeType)

        Try
            Dim resultGetBadgeTypes As PwDtuServiceReference.PwStatusGetBadgeTypes = PwDtuServiceClientInstance.GetBadgeTypes

            If resultGetBadgeTypes.TransStatus = PwDtuServiceReference.PwStatus.pwTransStatus.Success Then
                For Each pwBadgeType As PwDtuServiceReference.PwBadgeType In resultGetBadgeTypes.BadgeTypes
                    lstPWBadgeTypes.Add(pwBadgeType)
                Next

                bSuccess = True
            Else
                bSuccess = False
                sErr = resultGetBadgeTypes.TransStatusText
            End If

        Catch ex As Exception
            bSuccess = False
            sErr = modGeneral.GetExceptionText(ex, 25)
        End Try

        If Not bSuccess Then
            'Do NOT remove all rows from DB that are existing - Just exit the routine.
            RaiseLoggedEvent("Failed to get badge Types " & vbNewLine & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.WARNING) ''I don't think this should be a LOG_ERROR for our purposes.
        Else
            Try
                For Each pwBadgeType In lstPWBadgeTypes
                    Dim o = MapProwatchDTUBadgeType(pwBadgeType)
                    If Not o Is Nothing Then
                        lstBadgeTypes.Add(o)
                    End If
                Next

                RaiseLoggedEvent(CStr(lstBadgeTypes.Count) & " PWBadge Types Added " & vbNewLine & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.WARNING)
                bSuccess = True
            Catch ex As Exception
                RaiseLoggedEvent("Error downloading PWBadge Types " & vbNewLine & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
            End Try
        End If

        If bSuccess Then
            If sLastUpdate = "" Then
                'look for deleted items
                Dim lstRemovedHubs As List(Of BaseData) = GetDeletedRecords("badge_types", lstBadgeTypes, True, Nothing)
                If lstRemovedHubs.Count > 0 Then
                    RaiseBadgeTypesRemoved(lstRemovedHubs)
                End If
            End If
        End If

        If lstBadgeTypes.Count > 0 Then
            RaiseBadgeTypesUpdated(lstBadgeTypes)
        End If

        Return bSuccess
    End Function
    ''' <summary>
    ''' Keyed by the prefixed BadgeTypeID, which is what LookupXPEBadgeType resolves from a card's
    ''' external_data_2.
    ''' </summary>
    Private Function MapProwatchDTUBadgeType(pw As PwDtuServiceReference.PwBadgeType) As BadgeTypeData


        Dim badgeType As New BadgeTypeData()

        badgeType.external_id = GetExternalIDPrefix() & pw.BadgeTypeID

        badgeType.name = pw.Description

        Return badgeType
    End Function

#Region "Add New Card/Cardholder"
    ''' <summary>
    ''' Maps a card to a badge keyed by the prefixed card number. external_data keeps the owning
    ''' BadgeID and external_data_2 the card type, both resolved to local ids later. An invalid of
    ''' "" means usable; any other status stores its ToString text.
    ''' </summary>
    Private Function MapProwatchDTUBadge(pw As PwDtuServiceReference.PwCard) As BadgeData
        Dim badge As New BadgeData()

        badge.external_id = GetExternalIDPrefix() & pw.CardNumber
        badge.external_data = pw.BadgeID

        badge.badge_no = pw.CardNumber
        If pw.CardStatus Is Nothing Then
            RaiseLoggedEvent("Card Status Was Null for " & pw.CardNumber, Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
            badge.invalid = ""
        ElseIf CInt(pw.CardStatus) = 0 Then
            badge.invalid = ""
        Else
            badge.invalid = pw.CardStatus.ToString
        End If
        badge.activation_date = pw.IssueDate
        badge.expiration_date = pw.ExpireDate
        badge.pin = pw.PINCode
        badge.pin_exempt = pw.PINExempt

        If Not pw.CardType Is Nothing Then
            badge.external_data_2 = pw.CardType.BadgeTypeID

        Else
            RaiseLoggedEvent("Card - CardType Was Null for " & pw.CardNumber, Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
        End If
        Return badge
    End Function

    ''' <summary>
    ''' Maps one cardholder into the caller's lists: the user, an optional photo, one badge per card
    ''' and group-user records from card clearance codes. Returns False for Nothing, a missing
    ''' BadgeID or an excluded cardholder, so the caller can count failures.
    ''' </summary>
    Private Function MapSingleProwatchBadge(pw As PwDtuServiceReference.PwBadge,
                                            ByRef lstUserData As List(Of BaseData),
                                            ByRef lstAllUserExternalIDs As List(Of BaseData),
                                            ByRef lsPictures As List(Of BaseData),
                                            ByRef lstBadges As List(Of BaseData),
                                            ByRef lstAllBadgeExternalIDs As List(Of BaseData),
                                         ByRef lstAllGroupUserExternalIDs As List(Of BaseData),
                                         ByRef lstGroupUserRecords As List(Of BaseData),
                                            bMissingCardholder As Boolean,
                                            Optional bUpdatePicture As Boolean = True) As Boolean


        If pw Is Nothing Then
            Return False
        End If

        If pw.BadgeID Is Nothing Then
            RaiseLoggedEvent("Badge ID Was Empty!", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
            Return False
        End If

        ' The first custom field whose name matches decides. For example, with field Dept and
        ' prefix TMP, TextValue "TMP-4" excludes the cardholder and "OPS" keeps it.
        If Not String.IsNullOrEmpty(m_sExcludeBadgeFilter) AndAlso Not String.IsNullOrEmpty(m_sExcludeBadgeFieldName) Then
            Dim bExcludeBadge = False

            If pw.CustomBadgeFields IsNot Nothing Then
                For Each cf In pw.CustomBadgeFields
                    If cf IsNot Nothing AndAlso cf.ColumnName IsNot Nothing AndAlso cf.TextValue IsNot Nothing Then
                        If cf.ColumnName = m_sExcludeBadgeFieldName Then
                            If Not cf.TextValue.StartsWith(m_sExcludeBadgeFilter) Then
                                Exit For
                            Else
                                bExcludeBadge = True
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If

            If bExcludeBadge Then
                Return False
            End If
        End If

        Dim user As UserData = MapProwatchDTUUser(pw)
        lstUserData.Add(user)
        lstAllUserExternalIDs.Add(user)

        ' The photo is fetched per badge unless pictures are disabled, or unless they come from
        ' the bulk pass. A missing cardholder downloaded on demand always gets its photo when
        ' bUpdatePicture is True.
        If bUpdatePicture Then
            If Not m_bDisablePictures Then
                If Not m_bPicturesOutsideUsers OrElse bMissingCardholder Then
                    Dim resultGetUserPhoto As PwDtuServiceReference.PwStatusGetBlob = Nothing
                    resultGetUserPhoto = PwDtuServiceClientInstance.GetBadgePhoto(pw.BadgeID)

                    If resultGetUserPhoto IsNot Nothing Then
                        If resultGetUserPhoto.TransStatus = PwDtuServiceReference.PwStatus.pwTransStatus.Success AndAlso resultGetUserPhoto.BlobValue IsNot Nothing Then
                            ''Add User's Picture
                            Dim pic As New PictureData
                            pic.external_id = GetExternalIDPrefix() & pw.BadgeID
                            pic.picture = resultGetUserPhoto.BlobValue
                            lsPictures.Add(pic)
                            ' The picture record depends on the user through "picture_id".
                            pic.lstDependencies.Add(New BaseDataDependency("picture_id", user, ""))

                        End If
                    End If
                End If
            End If
        End If

        'Map Badge/Card Data
        If pw.Cards IsNot Nothing Then
            For Each Card In pw.Cards

                If Card Is Nothing Then
                    RaiseLoggedEvent("Single Card Was NULL!", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                    Continue For

                End If

                If Card.CardNumber Is Nothing OrElse Card.CardNumber = "" Then
                    RaiseLoggedEvent("Single Card NUMBER was NULL!", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                    Continue For
                End If
                ' The exclusion prefix also drops individual cards by number, even when no
                ' exclusion field name is set.
                If Not String.IsNullOrEmpty(m_sExcludeBadgeFilter) AndAlso Card.CardNumber.StartsWith(m_sExcludeBadgeFilter) Then
                    Continue For
                End If

                Dim badge As BadgeData = MapProwatchDTUBadge(Card)
                If Not badge Is Nothing Then
                    lstBadges.Add(badge)
                    lstAllBadgeExternalIDs.Add(badge)

                    ' The user's dependency list gets a "user_id" entry pointing at this badge.
                    user.lstDependencies.Add(New BaseDataDependency("user_id", badge, ""))

                End If

                'We cant put a badge into a group if the badge doesnt exist yet
                If Not m_bNoGroupsData AndAlso badge IsNot Nothing AndAlso String.IsNullOrEmpty(badge.invalid) AndAlso Card.ClearanceCodes IsNot Nothing AndAlso Card.ClearanceCodes.Length > 0 Then
                    For Each clearanceCode In Card.ClearanceCodes
                        If clearanceCode Is Nothing Then
                            RaiseLoggedEvent("Card ClearanceCode is Empty", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                            Continue For
                        End If
                        If clearanceCode.ClearCode Is Nothing OrElse String.IsNullOrEmpty(clearanceCode.ClearCode.ClearCodeID) Then
                            RaiseLoggedEvent("Card ClearanceCode.ClearCode is Empty", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                            Continue For
                        End If
                        If String.IsNullOrEmpty(clearanceCode.BadgeID) Then
                            RaiseLoggedEvent("Card ClearanceCode.BadgeID is Empty", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                            Continue For
                        End If
                        If String.IsNullOrEmpty(clearanceCode.CardNumber) Then
                            RaiseLoggedEvent("Card ClearanceCode.CardNumber is Empty", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                            Continue For
                        End If

                        Dim groupUser As New GroupUserData()
                        ' For example, clearance code CC3 on badge B77 with card 1234 gives prefix
                        ' + "CC3_B77_1234". The clearance code id is kept in external_data_2 for
                        ' the group lookup.
                        groupUser.external_id = GetExternalIDPrefix() & clearanceCode.ClearCode.ClearCodeID & "_" & clearanceCode.BadgeID & "_" & clearanceCode.CardNumber
                        groupUser.external_data_2 = clearanceCode.ClearCode.ClearCodeID
                        groupUser.external_data = clearanceCode.BadgeID

                        lstAllGroupUserExternalIDs.Add(groupUser)
                        lstGroupUserRecords.Add(groupUser)
                        user.lstDependencies.Add(New BaseDataDependency("user_id", groupUser, ""))
                    Next

                End If
            Next
        End If


        Return True
    End Function

#End Region


    ''' <summary>
    ''' Re-reads each card by the external_id it was given, maps it and sets user_id from the card's
    ''' BadgeID. A failed GetCard call adds nothing and is not reported.
    ''' </summary>
    Private Sub AddMissingOrUpdatedBadge(lstBadges As List(Of BaseData), ByRef lstOut As List(Of BaseData), conn As Data.Common.DbConnection, trans As Data.Common.DbTransaction, bRemoveDeleted As Boolean)

        RaiseLoggedEvent("Downloading Missing/Updated Cards info for " & CStr(lstBadges.Count) & " Cards", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
        For Each badge In lstBadges

            Dim resultGetCard As PwDtuServiceReference.PwStatusGetCard = PwDtuServiceClientInstance().GetCard(badge.external_id)

            If resultGetCard IsNot Nothing AndAlso resultGetCard.TransStatus = PwDtuServiceReference.PwStatus.pwTransStatus.Success Then
                Dim b As BadgeData = MapProwatchDTUBadge(resultGetCard.Card)
                If Not b Is Nothing Then
                    b.user_id = LookupXPEUser(b.external_data, conn, trans)
                    lstOut.Add(b)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Fetches full cardholder records one BadgeID at a time. It appends users, pictures, badges
    ''' and group users to lstOut in that order and then fills in group and badge type ids. With
    ''' bRemoveDeleted, removal detection runs over what was fetched, and only if no badge failed.
    ''' </summary>
    Private Sub AddMissingCardholders(lstUserIDs As List(Of String), ByRef lstOut As List(Of BaseData), conn As Data.Common.DbConnection, trans As Data.Common.DbTransaction, bRemoveDeleted As Boolean, Optional bUpdatePictureToo As Boolean = True)

        If lstUserIDs.Count > 0 Then
            ' Duplicate IDs are removed, so repeated changes to one card cost one service call.
            lstUserIDs = lstUserIDs.Distinct.ToList
        End If

        Dim bNonErrorResult As Boolean = True

        Dim lstdeletedGroupUsers As New List(Of BaseData)
        Dim lstdeletedBadges As New List(Of BaseData)
        Dim lstdeletedUsers As New List(Of BaseData)
        RaiseLoggedEvent("Downloading Missing Cardholder info for " & CStr(lstUserIDs.Count) & " Users", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)

        Dim i As Integer = 0
        For Each sBadgeID In lstUserIDs
            i += 1
            RaiseLoggedEvent("Getting Cardholder info for BadgeID: " & sBadgeID & " " & CStr(i) & "/" & CStr(lstUserIDs.Count), Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
            Dim resultgetBadge As PwDtuServiceReference.PwStatusGetBadge = PwDtuServiceClientInstance().GetBadge(sBadgeID, True)

            If resultgetBadge.TransStatus = PwDtuServiceReference.PwStatus.pwTransStatus.Success Then
                If resultgetBadge.BadgeResults IsNot Nothing AndAlso resultgetBadge.BadgeResults.Count > 0 Then
                    Dim lstBadgeData As New List(Of BaseData)
                    Dim lstAllGroupUserIDs As New List(Of BaseData)
                    Dim lstAllUserExternalIDs As New List(Of BaseData)
                    Dim lstMissingUsers As New List(Of BaseData)
                    Dim lstMissingPictures As New List(Of BaseData)
                    Dim lstMissingBadges As New List(Of BaseData)
                    Dim lstMissingGroupUsers As New List(Of BaseData)
                    For Each pwbadge In resultgetBadge.BadgeResults
                        ' Passes True for bMissingCardholder, so photos are fetched here even when
                        ' pictures normally come from the bulk pass.
                        If Not MapSingleProwatchBadge(pwbadge, lstMissingUsers, lstAllUserExternalIDs, lstMissingPictures,
                                                      lstMissingBadges, lstBadgeData, lstAllGroupUserIDs, lstMissingGroupUsers, True, bUpdatePictureToo) Then
                            bNonErrorResult = False
                        End If
                    Next

                    If lstMissingUsers.Count > 0 Then
                        If bRemoveDeleted Then
                            lstdeletedUsers.AddRange(lstMissingUsers)
                        End If
                        lstOut.AddRange(lstMissingUsers)
                    End If
                    If lstMissingPictures.Count > 0 Then
                        lstOut.AddRange(lstMissingPictures)
                    End If
                    If lstMissingBadges.Count > 0 Then
                        If bRemoveDeleted Then
                            lstdeletedBadges.AddRange(lstMissingBadges)
                        End If
                        lstOut.AddRange(lstMissingBadges)
                    End If
                    If lstMissingGroupUsers.Count > 0 Then
                        If bRemoveDeleted Then
                            lstdeletedGroupUsers.AddRange(lstMissingGroupUsers)
                        End If
                        lstOut.AddRange(lstMissingGroupUsers)
                    End If
                    'Update the group IDs
                    If lstMissingGroupUsers.Count > 0 Then
                        For Each gu As GroupUserData In lstMissingGroupUsers
                            gu.group_id = LookupXPEGroup(gu.external_data_2, conn, trans)
                        Next
                    End If
                    'Update the Badge Types
                    If lstMissingBadges IsNot Nothing Then
                        For Each b As BadgeData In lstMissingBadges
                            If Not b Is Nothing Then
                                b.badge_type_id = LookupXPEBadgeType(b.external_data_2, conn, trans)

                            End If
                        Next
                    End If
                Else
                    'resultgetBadge shows success, but returns no data
                    RaiseLoggedEvent("Non Success Result: No Badges Found despite Success result", Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
                    bNonErrorResult = False
                End If
            ElseIf resultgetBadge.TransStatus = PwDtuServiceReference.PwStatus.pwTransStatus.Fail AndAlso resultgetBadge.TransStatusText = "No records found" Then


            Else
                ' Any other failure blocks removal detection for the whole batch, so a partial
                ' download never removes cardholders.
                RaiseLoggedEvent("Non Success Result: " & CStr(resultgetBadge.TransStatus) & " " & resultgetBadge.TransStatusText, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
                bNonErrorResult = False
            End If
        Next

        If bRemoveDeleted Then
            If bNonErrorResult Then
                Dim lstRemovedUsers As List(Of BaseData) = GetDeletedRecords("users", lstdeletedUsers, True, Nothing)
                If lstRemovedUsers.Count > 0 Then
                    RaiseUsersRemoved(lstRemovedUsers)
                End If

                Dim lstUsersRemovedBadges As List(Of BaseData) = GetDeletedRecords("badges", lstdeletedBadges, True, Nothing)
                If lstUsersRemovedBadges.Count > 0 Then
                    RaiseBadgesRemoved(lstUsersRemovedBadges)
                End If
                'If a cardholder is removed, then the cardholder needs to be purged from the groups they were in
                Dim lstUsersRemovedGroupsUsers As List(Of BaseData) = GetDeletedRecords("groups_users", lstdeletedGroupUsers, True, Nothing)
                If lstUsersRemovedGroupsUsers.Count > 0 Then
                    RaiseGroupsUsersRemoved(lstUsersRemovedGroupsUsers)
                End If
            End If
        End If

    End Sub
#Region "User Updates"
    ''' <summary>
    ''' Sorting by issue date ascending gives the paged full sync a fixed order from page to page.
    ''' </summary>
    Private Function BuildPWSortList() As List(Of PwDtuServiceReference.PwSortBadge)
        'Sort by issue date, oldest first
        Dim lstSortBadge As New List(Of PwDtuServiceReference.PwSortBadge)
        Dim sortBadgeDate As New PwDtuServiceReference.PwSortBadge
        sortBadgeDate.SortField = PwDtuServiceReference.pwSortBadgeField.BadgeIssueDate
        sortBadgeDate.SortAscDesc = PwDtuServiceReference.pwSortAscDesc.Ascending
        lstSortBadge.Add(sortBadgeDate)

        Return lstSortBadge

    End Function
    ''' <summary>
    ''' Each enabled option adds one filter. With no options set, the list is empty and every badge
    ''' is returned.
    ''' </summary>
    Private Function BuildPWFilterList() As List(Of PwDtuServiceReference.PwFilterBadge)
        Dim lstFilters As New List(Of PwDtuServiceReference.PwFilterBadge)
        If m_bOnlyActiveBadges Then
            RaiseLoggedEvent("Filtering Active Badges Only", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
            Dim filterActiveOnly As New PwDtuServiceReference.PwFilterBadge()
            filterActiveOnly.FilterString = "Active"
            filterActiveOnly.FilterField = PwDtuServiceReference.pwFilterBadgeField.BadgeStatusDesc
            lstFilters.Add(filterActiveOnly)
        End If
        If m_bOnlyActiveCards Then
            RaiseLoggedEvent("Filtering Active Cards Only", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
            Dim filterCardsActiveOnly As New PwDtuServiceReference.PwFilterBadge()
            filterCardsActiveOnly.FilterCardStatus = PwDtuServiceReference.PwCard.pwCardStatus.Active

            filterCardsActiveOnly.FilterField = PwDtuServiceReference.pwFilterBadgeField.CardStatus
            lstFilters.Add(filterCardsActiveOnly)
        End If
        If Not String.IsNullOrEmpty(m_sLastNamefilter) Then
            'sLastName Starts with m_sLastNamefilter
            RaiseLoggedEvent("Filtering Last Name Starts With " & m_sLastNamefilter, Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
            Dim filter1 As New PwDtuServiceReference.PwFilterBadge
            filter1.FilterField = PwDtuServiceReference.pwFilterBadgeField.BadgeLastName
            filter1.FilterComparer = PwDtuServiceReference.pwFilterComparer.StartsWith
            filter1.FilterString = m_sLastNamefilter
            lstFilters.Add(filter1)
        End If

        Return lstFilters
    End Function

    ''' <summary>
    ''' Returns the BadgeIDs of cards whose chosen date field is at or after dtDate. A failed or
    ''' throwing query returns Nothing, while a successful one returns a list, possibly empty. That
    ''' lets the caller move its watermark only after a real answer.
    ''' </summary>
    Private Function GetCardsSinceLastDate(dtDate As DateTime, field As PwDtuServiceReference.pwFilterCardField) As List(Of String)
        Dim resultQueryCards As PwDtuServiceReference.PwStatusQueryCards = Nothing

        Dim lstFilters As New List(Of PwDtuServiceReference.PwFilterCard)
        Dim lstSorts As New List(Of PwDtuServiceReference.PwSortCard)
        Dim lstBadgeIDsChanged As List(Of String) = Nothing
        Dim filter As New PwDtuServiceReference.PwFilterCard
        filter.FilterField = field
        filter.FilterDate = dtDate
        filter.FilterComparer = PwDtuServiceReference.pwFilterComparer.GreaterThanEqualTo
        lstFilters.Add(filter)
        Try
            RaiseLoggedEvent("Querying for Cards Changed Since " & Format(dtDate, "yyyy-MM-dd HH:mm:ss.fff"), Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
            resultQueryCards = PwDtuServiceClientInstance.QueryCards(lstFilters.ToArray, lstSorts.ToArray, False)
            If resultQueryCards IsNot Nothing AndAlso resultQueryCards.TransStatus = PwDtuServiceReference.PwStatus.pwTransStatus.Success Then
                lstBadgeIDsChanged = New List(Of String)
                If resultQueryCards.Cards Is Nothing Then
                    RaiseLoggedEvent("Error Getting Modified Cards from Service", Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
                ElseIf resultQueryCards.Cards.Count > 0 Then
                    RaiseLoggedEvent("Getting Modified Cards from Service", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                    For Each c As PwDtuServiceReference.PwCard In resultQueryCards.Cards
                        ' One card per entry, so a cardholder with several changed cards appears
                        ' more than once. AddMissingCardholders removes the duplicates.
                        lstBadgeIDsChanged.Add(c.BadgeID)
                    Next

                End If
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Error in QueryCards for field:" & field.ToString & " Date:" & CStr(dtDate), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End Try
        Return lstBadgeIDsChanged
    End Function
#End Region
    ''' <summary>
    ''' Calls the QUERY Badges method to make sure ALL existing users have their security levels/time zones updated
    ''' </summary>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function UpdateExistingUsers(ByRef sErr As String) As Boolean


        ' Refreshes every live local user that has this prefix by downloading each one again.
        ' bRemoveDeleted is True, so removal detection runs over exactly the users that still
        ' exist.
        Dim bRet As Boolean = True
        Dim sSearchFilters As String = ""
        ' In LIKE, "_" matches any one character. With prefix P the pattern P_% matches P1 but not
        ' P alone.
        If Not String.IsNullOrEmpty(GetExternalIDPrefix()) Then
            sSearchFilters &= " AND external_id LIKE '" & GetExternalIDPrefix() & "_%'"
        End If

        Dim sSQL As String = "SELECT external_id from users where deleted_at IS NULL AND external_id IS NOT NULL " & sSearchFilters
        Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)

        If dt Is Nothing Then
            bRet = False
        Else
            Dim lstIDs As New List(Of String)
            For Each dr As DataRow In dt.Rows
                ' The prefix is stripped because the service is asked for its own BadgeIDs.
                lstIDs.Add(RemoveDMPrefix(NullToString(dr.Item("external_id"), "")))
            Next
            If Not lstIDs Is Nothing AndAlso lstIDs.Count > 0 Then
                Dim lstData As New List(Of BaseData)
                AddMissingCardholders(lstIDs, lstData, Nothing, Nothing, True, True)

                If lstData.Count > 0 Then
                    bRet = RaiseMessageQueueDataChanged(lstData)
                End If
            End If
        End If
        Return bRet
    End Function
    ''' <summary>
    ''' Partial user sync. It asks for cards changed since the last_changed_sync watermark and
    ''' re-downloads their cardholders, without removal detection.
    ''' </summary>
    Private Function UpdateUserPartialInfo(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = True


        Try
            Dim lstIDChanged As New List(Of String)
            ' With no stored watermark the window starts now, so the first run finds nothing and
            ' only sets the watermark.
            Dim newTime As DateTime = Now()
            If m_htSettings.Item("last_changed_sync") IsNot Nothing Then
                newTime = CDate(m_htSettings.Item("last_changed_sync"))
            End If
            ' For example, a watermark of 10:00:00 with an offset of -30 queries from 09:59:30.
            If m_dblServerTimeOffset <> 0 Then
                newTime = newTime.AddSeconds(m_dblServerTimeOffset)
            End If

            Dim lstChangedCardsSinceLastTime = GetCardsSinceLastDate(newTime, PwDtuServiceReference.pwFilterCardField.CardLastChangeDate)
            If lstChangedCardsSinceLastTime IsNot Nothing Then
                'Only update the last sync once the data has been successfully retrieved from the service
                m_htSettings.Item("last_changed_sync") = Now()
                ' Reports the new watermark to the framework under the key last_changed_sync.
                RaiseTableStateChangedFromDataManager("last_changed_sync", m_htSettings.Item("last_changed_sync"))

                If lstChangedCardsSinceLastTime.Count > 0 Then
                    lstIDChanged.AddRange(lstChangedCardsSinceLastTime)
                End If
            End If

            If lstIDChanged IsNot Nothing AndAlso lstIDChanged.Count > 0 Then
                Dim lstData As New List(Of BaseData)
                AddMissingCardholders(lstIDChanged, lstData, Nothing, Nothing, False, True)

                If lstData.Count > 0 Then
                    bRet = RaiseMessageQueueDataChanged(lstData)
                End If
            End If

        Catch ex As Exception
            bRet = False
            sErr = modGeneral.GetExceptionText(ex, 25)
            RaiseLoggedEvent("Error Getting Partial user Info: " & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End Try

        Return bRet
    End Function


#Region "Badges"

    ''' <summary>
    ''' Full cardholder sync. It pages through QueryBadges, maps each page and raises users, then
    ''' photos, badges and group users with their local ids resolved. After all pages succeed it
    ''' runs removal detection over everything seen.
    ''' </summary>
    Private Function UpdateUsersAndBadgesAndPicturesAndGroupsUsers(ByRef sErr As String) As Boolean
        If m_bFullSyncOnlyExisting Then
            Return UpdateExistingUsers(sErr)
        End If
        Dim bSuccess As Boolean = True

        Dim lstAllBadgeExternalIDs As New List(Of BaseData)
        Dim lstAllGroupUserExternalIDs As New List(Of BaseData)
        Dim lstAllUserExternalIDs As New List(Of BaseData)

        'Get ALL time badge changes - use Query to get the external IDs, then Do a mass call to GetCard for each ID
        Try
            Dim iPage As Integer = 1
            ' The company list is split on commas. An empty setting still yields one empty entry,
            ' so Length is at least 1.
            Dim paramCompaniesToPull() As String = m_sCompanyCodesFilter.Split(",")
            Dim companyIndex As Integer = 0
            Dim sCompany As String = Nothing
            If paramCompaniesToPull.Length > 0 Then
                sCompany = paramCompaniesToPull(0)
            End If

            Do
                Dim bResultsFromServer As Boolean = True
                Dim resultQueryBadges As PwDtuServiceReference.PwStatusQueryBadges = Nothing

                ' Repeats while pages keep coming back with data, moving iPage forward. An empty
                ' page or a failure ends it.
                While bSuccess AndAlso bResultsFromServer
                    'These get put into local variables so that the memory of the static one can be trimmed out
                    Dim lstUserData As New List(Of BaseData)
                    Dim lstPictureData As New List(Of BaseData)
                    Dim lstBadgeData As New List(Of BaseData)
                    Dim lstGroupUserRecords As New List(Of BaseData)

                    If paramCompaniesToPull.Length > companyIndex + 1 Then
                        companyIndex += 1
                        If Not String.IsNullOrEmpty(paramCompaniesToPull(companyIndex)) Then
                            sCompany = paramCompaniesToPull(companyIndex)
                        Else
                            sCompany = Nothing
                        End If
                    Else
                        sCompany = Nothing
                    End If
                    Dim lstSorts As List(Of PwDtuServiceReference.PwSortBadge) = BuildPWSortList()
                    Dim lstFilters As List(Of PwDtuServiceReference.PwFilterBadge) = BuildPWFilterList()

                    If Not String.IsNullOrEmpty(sCompany) Then
                        RaiseLoggedEvent("Filtering Company Code " & sCompany, Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                        Dim filter As New PwDtuServiceReference.PwFilterBadge
                        filter.FilterField = PwDtuServiceReference.pwFilterBadgeField.CardCompanyDesc
                        filter.FilterString = sCompany
                        lstFilters.Add(filter)
                    End If

                    'Only the Badge ID and Card list from QueryBadges is good - all other data points in this method should be IGNORED.
                    If m_bDisablePagination Then
                        RaiseLoggedEvent("Grabbing All Badge Data via QueryBadges", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                        resultQueryBadges = PwDtuServiceClientInstance.QueryBadges(lstFilters.ToArray, lstSorts.ToArray, True)
                        bResultsFromServer = False

                    Else
                        RaiseLoggedEvent("Grabbing Page of Data " & CStr((iPage - 1) * m_iPageSize) & " - " & CStr(iPage * m_iPageSize), Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)

                        ' Each page is tried at most twice, and the first successful status ends
                        ' the retries.
                        For i = 0 To 1
                            sErr = ""
                            Try

                                resultQueryBadges = PwDtuServiceClientInstance.QueryBadgesPaging(m_iPageSize, iPage, lstFilters.ToArray, lstSorts.ToArray, True)
                            Catch ex As Exception
                                resultQueryBadges = Nothing
                                sErr = modGeneral.GetExceptionText(ex)
                            End Try
                            If resultQueryBadges IsNot Nothing AndAlso resultQueryBadges.TransStatus = PwDtuServiceReference.PwStatus.pwTransStatus.Success Then
                                Exit For
                            Else
                                RaiseLoggedEvent("Retrying Paginated Badge Query on page " & CStr(iPage) & vbNewLine & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
                            End If
                        Next

                    End If

                    If resultQueryBadges.TransStatus = PwDtuServiceReference.PwStatus.pwTransStatus.Success Then
                        ' An empty page means the whole badge set has been read.
                        If resultQueryBadges.Badges IsNot Nothing AndAlso resultQueryBadges.Badges.Count = 0 Then
                            'Nothing to update
                            bResultsFromServer = False
                            RaiseLoggedEvent("End of Paginated. ", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                        Else
                            If m_bDisablePagination Then
                                RaiseLoggedEvent("All Badge Data Retrieved. " & CStr(resultQueryBadges.Badges.Count) & " Records Retrieved", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                            Else
                                RaiseLoggedEvent("Paginated Data Retrieved. " & CStr(resultQueryBadges.Badges.Count) & " Records Retrieved", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                            End If
                            If lstUserData Is Nothing Then
                                RaiseLoggedEvent("lstUserData is NULL before mapping", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                            End If

                            If lstAllUserExternalIDs Is Nothing Then
                                RaiseLoggedEvent("lstAllUserExternalIDs is NULL before mapping", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                            End If
                            If lstPictureData Is Nothing Then
                                RaiseLoggedEvent("lsPictures is NULL before mapping", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                            End If
                            If lstBadgeData Is Nothing Then
                                RaiseLoggedEvent("lstBadges is NULL before mapping", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                            End If
                            If lstAllBadgeExternalIDs Is Nothing Then
                                RaiseLoggedEvent("lstAllBadgeExternalIDs is NULL before mapping", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                            End If
                            If lstAllGroupUserExternalIDs Is Nothing Then
                                RaiseLoggedEvent("lstAllGroupUserExternalIDs is NULL before mapping", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                            End If
                            If lstGroupUserRecords Is Nothing Then
                                RaiseLoggedEvent("lstGroupUserRecords is NULL before mapping", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                            End If
                            If g_dbConn Is Nothing Then
                                RaiseLoggedEvent("g_dbConn is NULL before mapping", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                            End If
                            ' The unpaged mode sends every returned BadgeID through
                            ' AddMissingCardholders with removal detection and returns at once.
                            ' The removal block at the end of this method is skipped.
                            If m_bDisablePagination Then
                                'Runs in context of Real Time FIX
                                Dim lstMissingCards As New List(Of String)
                                For Each pwbadge In resultQueryBadges.Badges
                                    If pwbadge IsNot Nothing AndAlso Not String.IsNullOrEmpty(pwbadge.BadgeID) Then
                                        lstMissingCards.Add(pwbadge.BadgeID)
                                    End If
                                Next
                                bSuccess = False
                                Dim lstOut As New List(Of BaseData)
                                AddMissingCardholders(lstMissingCards, lstOut, Nothing, Nothing, True)
                                If lstOut.Count > 0 Then
                                    bSuccess = RaiseMessageQueueDataChanged(lstOut)
                                End If
                                UpdateUsersAndBadgesAndPicturesAndGroupsUsers = bSuccess
                                Exit Function
                            End If
                            'Create a Map of the LocalExternalIDs 
                            Dim iProcessed As Integer = 0
                            For Each pwbadge As PwDtuServiceReference.PwBadge In resultQueryBadges.Badges
                                If MapSingleProwatchBadge(pwbadge, lstUserData, lstAllUserExternalIDs, lstPictureData,
                                                          lstBadgeData, lstAllBadgeExternalIDs, lstAllGroupUserExternalIDs, lstGroupUserRecords, False) Then
                                    iProcessed += 1
                                    ' Progress is logged every 50 successfully mapped badges, for
                                    ' example at 50, 100 and 150 out of a page.
                                    If iProcessed > 0 AndAlso iProcessed Mod 50 = 0 Then
                                        RaiseLoggedEvent("Looking up user data for record " & CStr(iProcessed) & "/" & CStr(resultQueryBadges.Badges.Count) & " Records Retrieved", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                                    End If
                                End If

                            Next
                            If lstUserData Is Nothing Then
                                RaiseLoggedEvent("lstUserData is NULL after mapping", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                            End If

                            If lstAllUserExternalIDs Is Nothing Then
                                RaiseLoggedEvent("lstAllUserExternalIDs is NULL after mapping", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                            End If
                            If lstPictureData Is Nothing Then
                                RaiseLoggedEvent("lsPictures is NULL after mapping", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                            End If
                            If lstBadgeData Is Nothing Then
                                RaiseLoggedEvent("lstBadges is NULL after mapping", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                            End If
                            If lstAllBadgeExternalIDs Is Nothing Then
                                RaiseLoggedEvent("lstAllBadgeExternalIDs is NULL after mapping", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                            End If
                            If lstAllGroupUserExternalIDs Is Nothing Then
                                RaiseLoggedEvent("lstAllGroupUserExternalIDs is NULL after mapping", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                            End If
                            If lstGroupUserRecords Is Nothing Then
                                RaiseLoggedEvent("lstGroupUserRecords is NULL after mapping", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                            End If
                            If g_dbConn Is Nothing Then
                                RaiseLoggedEvent("g_dbConn is NULL after mapping", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                            End If
                            ' Users are raised first, so their records exist before the badges and
                            ' group users that reference them.
                            If lstUserData.Count > 0 Then
                                Dim lstCardsRemovedPassword As New List(Of String)
                                RaiseUsersUpdated(lstUserData)
                            End If
                            If lstBadgeData.Count > 0 OrElse lstGroupUserRecords.Count > 0 OrElse lstPictureData.Count > 0 Then

                                RaiseLoggedEvent("Opening Connection for Mapping of Records. Badges: " & CStr(lstBadgeData.Count) & " Groups_Users:" & CStr(lstGroupUserRecords.Count) & " Pictures:" & CStr(lstPictureData.Count), Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                                'Need to look this stuff up later
                                Dim conn As Data.Common.DbConnection = Nothing
                                Try
                                    conn = g_dbConn.CreateDbConnection
                                    conn.Open()
                                    Dim trans As Data.Common.DbTransaction
                                    trans = conn.BeginTransaction

                                    ' Caches are filled only when empty. Groups or badge types
                                    ' added since are picked up by the database fallback in the
                                    ' Lookup methods.
                                    If m_dicGroupLookup.Count = 0 Then
                                        FillGroupLookupDictionary(conn, trans)
                                    End If
                                    If m_dicBadgeTypes.Count = 0 Then
                                        FillBadgeTypesLookupDictionary(conn, trans)
                                    End If

                                    If lstGroupUserRecords IsNot Nothing Then
                                        For Each gu As GroupUserData In lstGroupUserRecords
                                            If Not gu Is Nothing Then
                                                gu.group_id = LookupXPEGroup(gu.external_data_2, conn, trans)

                                            End If
                                        Next
                                    End If
                                    If lstBadgeData IsNot Nothing Then
                                        For Each b As BadgeData In lstBadgeData
                                            If b IsNot Nothing Then
                                                b.badge_type_id = LookupXPEBadgeType(b.external_data_2, conn, trans)
                                            End If
                                        Next
                                    End If

                                    If trans IsNot Nothing Then
                                        trans.Commit()
                                    End If
                                    If conn IsNot Nothing Then
                                        If conn.State = ConnectionState.Open Then
                                            conn.Close()
                                        End If
                                        conn.Dispose()
                                        conn = Nothing
                                    End If

                                Catch ex As Exception
                                    bSuccess = False
                                    sErr = "Internal DB Mappings Error: " & modGeneral.GetExceptionText(ex)
                                End Try

                                If lstPictureData.Count > 0 Then
                                    RaisePicturesUpdated(lstPictureData)
                                End If

                                If lstBadgeData.Count > 0 Then
                                    RaiseBadgesUpdated(lstBadgeData)
                                End If

                                If lstGroupUserRecords.Count > 0 Then
                                    RaiseGroupsUsersUpdated(lstGroupUserRecords)
                                End If

                            End If

                        End If
                        bSuccess = True
                    Else
                        bSuccess = False
                        sErr = resultQueryBadges.TransStatusText
                    End If
                    iPage += 1
                End While
            Loop Until sCompany Is Nothing

        Catch ex As Exception
            sErr = modGeneral.GetExceptionText(ex)
            bSuccess = False
        End Try

        If Not bSuccess Then
            RaiseLoggedEvent("Failed to get users " & vbNewLine & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.WARNING)
        Else
            ' Removal runs over the lists collected across all pages, so a record is only a
            ' candidate if it was absent from every page.
            Dim lstRemovedUsers As List(Of BaseData) = GetDeletedRecords(cXPE_DB.TABLE_USERS, lstAllUserExternalIDs, True)
            If lstRemovedUsers.Count > 0 Then
                RaiseUsersRemoved(lstRemovedUsers)
            End If
            Dim lstRemovedUserGroups As List(Of BaseData) = GetDeletedRecords(cXPE_DB.TABLE_GROUPS_USERS, lstAllGroupUserExternalIDs, True)
            If lstRemovedUserGroups.Count > 0 Then
                RaiseGroupsUsersRemoved(lstRemovedUserGroups)
            End If

            Dim lstRemovedUserBadges As List(Of BaseData) = GetDeletedRecords(cXPE_DB.TABLE_BADGES, lstAllBadgeExternalIDs, True)
            If lstRemovedUserBadges.Count > 0 Then
                RaiseBadgesRemoved(lstRemovedUserBadges)
            End If

        End If


        Return bSuccess
    End Function

    ''' <summary>
    ''' Maps a cardholder to a user keyed by the prefixed BadgeID, the same key the software events
    ''' and caches use. Configured custom fields are then copied either into UserData fields by name
    ''' or into numbered custom fields.
    ''' </summary>
    Private Function MapProwatchDTUUser(pw As PwDtuServiceReference.PwBadge) As UserData

        Dim user As New UserData()

        user.external_id = GetExternalIDPrefix() & pw.BadgeID
        user.external_data = CStr(pw.IssueDate)

        user.first_name = pw.FirstName
        user.last_name = pw.LastName
        user.mi = pw.MiddleName
        user.start_date = pw.IssueDate
        user.end_date = pw.ExpireDate

        'Populate custom fields***
        If m_htUserCustomFields.Count > 0 Then
            Dim modelTypeUser As Type = GetType(UserData)
            Dim modelTypeBadge As Type = GetType(PwDtuServiceReference.PwBadge)
            'We need to remove UDF values first as they are always CASE SENSITIVE in SQL.
            'Trying to do the UDF(#)='custom value' case INSENSITIVE via linq on the SQL side is a major headache
            Dim htCloneFields As Hashtable = CType(m_htUserCustomFields.Clone, Hashtable)
            Dim htCustomMap As New Hashtable
            For Each cf In pw.CustomBadgeFields
                If htCloneFields.ContainsKey(cf.ColumnName) Then
                    'Translate the Mapping from UDF(3) to 3
                    Dim field As String = htCloneFields.Item(cf.ColumnName).ToString
                    'Check for UDF mapping
                    If field.Contains("(UDF") Then
                        ' ParseUDFText output is read as an integer key. If Integer.TryParse fails
                        ' it sets ipulled to 0, so the value is stored under key 0.
                        Dim parsetext As String = ParseUDFText(field)
                        If Not String.IsNullOrEmpty(parsetext) Then
                            Dim ipulled = -1
                            Integer.TryParse(parsetext, ipulled)
                            htCustomMap.Item(ipulled) = cf.TextValue
                        End If
                    Else
                        'Fix for SQL Case Sensitivity - the names must be properly case compared to the USER MODEL, not the
                        'user inserted custom list of fields not being CASE sensitive
                        modelTypeUser.GetField(CStr(htCloneFields.Item(cf.ColumnName))).SetValue(user, cf.TextValue)
                        htCloneFields.Remove(cf.ColumnName)
                    End If

                End If
                If htCloneFields.Count = 0 Then
                    Exit For
                End If
            Next
            'Now search the PROPERTIES 
            If htCloneFields.Count > 0 Then

                ' Names still unmatched after the custom columns are tried against PwBadge's own
                ' properties, such as the BadgeType object.
                Dim modelFields = modelTypeBadge.GetProperties

                For Each fld In modelFields
                    If htCloneFields.ContainsKey(fld.Name) Then
                        'Translate the Mapping from UDF(3) to 3
                        Dim field As String = htCloneFields.Item(fld.Name).ToString
                        'Check for UDF mapping
                        If field.Contains("(UDF") Then
                            Dim parsetext As String = ParseUDFText(field)
                            If Not String.IsNullOrEmpty(parsetext) Then
                                Dim ipulled = -1
                                Integer.TryParse(parsetext, ipulled)
                                'Property Value TYPE is NOT part of the User Data Type
                                If fld.Name = "BadgeType" Then
                                    'Keep a copy of the Original Data so it can be manipulated in the source
                                    Dim eOrigBadgeTypeCopy As PwDtuServiceReference.PwBadgeType = CType(fld.GetValue(pw), PwDtuServiceReference.PwBadgeType)
                                    If eOrigBadgeTypeCopy IsNot Nothing Then
                                        htCustomMap.Item(ipulled) = eOrigBadgeTypeCopy.Description
                                    Else
                                        RaiseLoggedEvent("BadgeType Value Not Found for " & pw.BadgeID, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
                                    End If
                                Else
                                    htCustomMap.Item(ipulled) = fld.GetValue(pw)
                                End If
                            End If
                        Else

                            Dim propField = modelTypeUser.GetField(field)
                            'Property Value TYPE is NOT part of the User Data Type
                            If fld.Name = "BadgeType" Then
                                'Keep a copy of the Original Data so it can be manipulated in the source
                                Dim eOrigBadgeTypeCopy As PwDtuServiceReference.PwBadgeType = CType(fld.GetValue(pw), PwDtuServiceReference.PwBadgeType)
                                If eOrigBadgeTypeCopy IsNot Nothing Then
                                    propField.SetValue(user, eOrigBadgeTypeCopy.Description)
                                Else
                                    RaiseLoggedEvent("BadgeType Value Not Found for " & pw.BadgeID, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
                                End If
                            Else
                                propField.SetValue(user, fld.GetValue(pw))
                            End If
                            'Used in case of duplicate keys
                            htCloneFields.Remove(fld.Name)
                        End If

                    End If
                    If htCloneFields.Count = 0 Then
                        Exit For
                    End If
                Next
            End If
            If htCustomMap.Count > 0 Then
                user.htCustomFields = htCustomMap
            End If
        End If

        Return user
    End Function
#End Region


#End Region


#End Region

#End Region

#Region "MISC METHODS"

    ''' <summary>
    ''' The single WCF client reused by every service call. SetSettings and CloseServiceClient set
    ''' it to Nothing so the next use rebuilds it.
    ''' </summary>
    Private _serviceClient As PwDtuServiceReference.PwDtuServiceClient = Nothing
    Private Function PwDtuServiceClientInstance() As PwDtuServiceReference.PwDtuServiceClient

        ' A new client stays in the Created state until its first call.
        ' CreateServerInformationClient keeps any client that is neither Nothing nor Faulted, so
        ' in practice it is rebuilt only after a fault or a reset.
        If _serviceClient Is Nothing OrElse _serviceClient.State <> ServiceModel.CommunicationState.Opened Then
            CreateServerInformationClient()
        End If
        Return _serviceClient
    End Function

    ''' <summary>
    ''' Abort ends the channel at once instead of waiting for a graceful close. The field is then
    ''' cleared so the next call builds a new client.
    ''' </summary>
    Public Sub CloseServiceClient()
        If _serviceClient IsNot Nothing Then
            _serviceClient.Abort()
            _serviceClient.Close()
            _serviceClient = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Builds the client: it discards a faulted one, then creates a new one with the configured
    ''' scheme, endpoint, binding, timeouts and user name credentials.
    ''' </summary>
    Private Sub CreateServerInformationClient()

        If _serviceClient IsNot Nothing AndAlso _serviceClient.State = ServiceModel.CommunicationState.Faulted Then
            _serviceClient.Abort()
            _serviceClient.Close()
            _serviceClient = Nothing
        End If

        If _serviceClient Is Nothing Then
            Dim sProtocoLHeader As String = "http://"
            If m_bUseHTTPS Then
                sProtocoLHeader = "https://"
            End If

            ' ServicePointManager's callback is process-wide, so it also applies to every other
            ' HTTPS connection the process makes through that API.
            Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateCert)

            Dim endpointAddress As New EndpointAddress(sProtocoLHeader & m_sServerIP & ":" & m_sServerPort & "/ProWatch/DTUService")
            ' The named configuration is loaded from the application's config file, and the lines
            ' below override its security mode, size limits and timeouts.
            Dim binding As New BasicHttpBinding("prowatchDTUHttpBinding")
            binding.Security.Mode = BasicHttpSecurityMode.TransportCredentialOnly
            binding.Security.Message.ClientCredentialType = BasicHttpMessageCredentialType.UserName

            ' 2147483647 is Int32.MaxValue, the largest value these size properties accept, so
            ' large badge and photo responses are not cut off by the default limits.
            binding.MaxReceivedMessageSize = 2147483647
            binding.MaxBufferPoolSize = 2147483647
            binding.MaxBufferSize = 2147483647

            binding.OpenTimeout = New TimeSpan(0, 0, m_iDTUTimeout)
            binding.CloseTimeout = New TimeSpan(0, 0, m_iDTUTimeout)
            binding.ReceiveTimeout = New TimeSpan(0, 0, m_iDTUTimeout)
            binding.SendTimeout = New TimeSpan(0, 0, m_iDTUTimeout)
            ' HTTPS uses the separate WSHttpBinding configuration, and the BasicHttpBinding
            ' prepared above is not passed to the client.
            If m_bUseHTTPS Then
                Dim binding2 As New WSHttpBinding("ProWatch_DTU_WS_Https_Binding")
                binding2.MaxReceivedMessageSize = 2147483647
                binding2.MaxBufferPoolSize = 2147483647

                binding2.OpenTimeout = New TimeSpan(0, 0, m_iDTUTimeout)
                binding2.CloseTimeout = New TimeSpan(0, 0, m_iDTUTimeout)
                binding2.ReceiveTimeout = New TimeSpan(0, 0, m_iDTUTimeout)
                binding2.SendTimeout = New TimeSpan(0, 0, m_iDTUTimeout)

                _serviceClient = New PwDtuServiceReference.PwDtuServiceClient(binding2, endpointAddress)
            Else

                _serviceClient = New PwDtuServiceReference.PwDtuServiceClient(binding, endpointAddress)
            End If

            ' Credentials are set on the new client before its first call opens the channel.
            _serviceClient.ClientCredentials.UserName.UserName = m_sLogin
            _serviceClient.ClientCredentials.UserName.Password = m_sPassword

        End If

    End Sub
    ''' <summary>
    ''' Accepts a server certificate only when the TLS stack reported no policy errors.
    ''' </summary>
    Private Function ValidateCert(sender As Object, certificate As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function
#End Region
    ''' <summary>
    ''' Builds a WHERE fragment for this manager's rows. For example, prefix P gives " external_id
    ''' IS NOT NULL AND external_id LIKE 'P%' ", and an empty prefix keeps only the NOT NULL test.
    ''' </summary>
    Private Function NonNullExternalIDForThisPrefix() As String
        NonNullExternalIDForThisPrefix = " external_id IS NOT NULL "

        If GetExternalIDPrefix() <> "" Then
            NonNullExternalIDForThisPrefix = NonNullExternalIDForThisPrefix & "AND external_id LIKE '" & GetExternalIDPrefix() & "%' "

        End If
    End Function

    ''' <summary>
    ''' Returns, as text, the largest value of sField among this prefix's live rows where the field
    ''' is set, or "" when there are none or the query fails. Table and field names are placed
    ''' straight into the SQL.
    ''' </summary>
    Private Function GetTableLastUpdated(sTable As String, sField As String) As String
        GetTableLastUpdated = ""
        Dim sError As String = ""

        Dim drs = g_dbConn.GetDataRowsBySQL(String.Format("SELECT MAX(" & sField & ") as this_value from " & sTable & " where " & NonNullExternalIDForThisPrefix() & " AND  deleted_at is NULL AND (" & sField & " IS NOT NULL)"), Nothing, Nothing, sError)

        If Not drs Is Nothing AndAlso drs.Count = 1 Then
            GetTableLastUpdated = NullToString(drs(0).Item(0), "")

        End If

    End Function

End Class
