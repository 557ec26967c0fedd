' Connects the DTU data manager framework to a Pro-Watch REST data service, as a partial class
' derived from cBaseDataManager. SetSettings copies a settings Hashtable into the fields below, so
' it must run before any code that reads them. GetTableDataFields queries the API for the user
' field names a mapping can use. Software events, whether they arrive from the message queue or
' are handed in directly, are dispatched by runtime type to the PwEvent handler or the AuditLog
' handler. UpdateOccupancy pulls occupancy only when that feature is switched on.
Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports Honeywell.ProWatch.DataService
Imports DataManagerBase
Imports DataManagerBase.modDataManagerEnums
Imports Microsoft.AspNet.SignalR.Client
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RestSharp
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Partial Public Class ProwatchRESTDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' Replaced by "full_import" when present. Keys that are absent keep the value already held, so
    ''' a second SetSettings call without the key leaves the earlier value in place.
    ''' </summary>
    Dim m_sFullImportName As String = "DEFAULT"
    Dim m_sPartialImportName As String = ""
    Dim m_sActivityImportName As String = ""
    Dim m_sServerIP As String = "localhost"
    ''' <summary>
    ''' Default REST port, kept unless "server_port" is supplied.
    ''' </summary>
    Dim m_sServerPort As String = "8734"

    Dim m_slogin As String = ""
    Dim m_sPassword As String = ""
    Dim m_bOnlyActiveBadges As Boolean = False
    Dim m_bOnlyActiveCards As Boolean = False
    Dim m_sCompanyCodesFilter As String = ""
    Dim m_sClearanceCodesUser As String = ""
    Dim m_sExcludeBadgeFilter As String = ""
    Dim m_sAreaNameFilter As String = ""
    Dim m_sReaderNameFilter As String = ""
    Dim m_sClearanceCodeNameFilter As String = ""
    ''' <summary>
    ''' Stays -1 until "page_size" is set. SetSettings also copies it into m_iPicturePageSize when
    ''' no "pictures_page_size" key exists.
    ''' </summary>
    Dim m_iPageSize As Integer = - 1
    Dim m_iPicturePageSize As Integer = - 1
    Private m_sCustomBlobType As String = ""
    Dim m_bDisablePictures As Boolean = False
    Dim m_sLastNameFilter As String = ""
    Dim m_sExcludeBadgeFieldName As String = ""
    Dim m_sReaderHardwareClasses As String = ""
    Dim m_bUseHttps As Boolean = False
    Dim m_bNoGroupsData As Boolean = False

    Dim m_sSignalREventsUser As String = ""
    Dim m_sSignalREventsWorkstation As String = ""
    Dim m_sSignalRDataChangeUserName As String = ""
    ''' <summary>
    ''' SetSettings restores this default, and the one on the next line, whenever the matching key
    ''' is missing, unlike most settings, which keep their prior value.
    ''' </summary>
    Dim m_sSignalREventsPort As String = "8735"
    Dim m_sSignalRDataChangePort As String = "8736"
    Dim m_bSignalREventsHttps As Boolean = False
    Dim m_bSignalRDataChangeHttps As Boolean = False
    Dim m_bSignalREventsEnabled As Boolean = True
    Dim m_bSignalRDataChangesEnabled As Boolean = True
    Dim m_bTraceSignalREvents As Boolean = False
    Dim m_bTraceSignalRDataChange As Boolean = False

    Dim m_bUseProwatchDoors As Boolean = False
    Dim m_sEventTypes As String = ""

    Dim m_bIgnoreSSLErrors As Boolean = False
    Dim m_bUseLocalGrants As Boolean = False
    ''' <summary>
    ''' SetSettings replaces this with the "customFields" Hashtable object from the settings, not
    ''' with a copy of its entries.
    ''' </summary>
    Dim m_htUserCustomFields As Hashtable = New Hashtable()
    Dim m_bOverlyVerboseAPIData As Boolean = False
    Dim m_bTraceSignalR As Boolean = False

    Dim m_lstEventTypes As List(Of String) = New List(Of String)

    Dim m_sOccupantZones As String = ""
    ''' <summary>
    ''' Holds zone external_id values looked up from the zones table, not the numeric zone IDs typed
    ''' into "occupant_zones".
    ''' </summary>
    Dim m_sLstOccupantZones As List(Of String) = New List(Of String)
    Dim m_bDebugOccupancy As Boolean = False

    Dim m_bDebugLogDevInfo As Boolean = False

    Dim m_bPullUnknownBadges As Boolean = True
    Dim m_bPicturesOutsideUsers As Boolean = True
    Dim m_bAssumeZonesOutside As Boolean = False

    ''' <summary>
    ''' Never empty once SetSettings has run, because a default name is added when no names are
    ''' configured.
    ''' </summary>
    Dim m_lstSecondaryReaders As List(Of String) = New List(Of String)
    ''' <summary>
    ''' Filled from the same "reader_name_filter" key as m_sReaderNameFilter, so both always hold
    ''' the same text after SetSettings.
    ''' </summary>
    Dim m_sReadersNameFilter As String = ""
    Dim m_dblServerTimeOffset As Double = 0
    ''' <summary>
    ''' 120 applies only until SetSettings runs. That method sets 0 when "rest_timeout" is absent.
    ''' </summary>
    Dim m_iRESTTimeout As Integer = 120
    Dim eventSubscription As ProwatchEventSubscription = Nothing
    Dim dataChangeSubscription As ProwatchDataChangeSubscription = Nothing
    ''' <summary>
    ''' These lookups map string keys to integer IDs. ConcurrentDictionary lets several threads read
    ''' and write them without extra locking.
    ''' </summary>
    Dim m_dicUserLookup As ConcurrentDictionary(Of String, Integer) = New ConcurrentDictionary(Of String, Integer)()
    Dim m_dicGroupLookup As ConcurrentDictionary(Of String, Integer) = New ConcurrentDictionary(Of String, Integer)()
    Dim m_dicBadgeTypes As ConcurrentDictionary(Of String, Integer) = New ConcurrentDictionary(Of String, Integer)()

    Private EventSrvProxy As IHubProxy = Nothing
    Private hubConn As HubConnection = Nothing
    Dim m_bSoftwareEventsEnabled As Boolean = False


    Public Overrides Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE

        Return modDataManagerEnums.DATAMANAGER_TYPE.PROWATCH_REST
    End Function

    Public Overrides Sub SetSettings(ByVal ht As Hashtable, ByVal dbConn As cDb)
        ' Base settings are applied first so that shared state such as g_dbConn and m_htSettings
        ' is in place before this class reads its own keys.
        MyBase.SetSettings(ht, dbConn)
        If ht.Contains("full_import") Then
            m_sFullImportName = CStr(ht("full_import"))
        End If

        If (ht.Contains("server_ip")) Then
            m_sServerIP = CStr(ht("server_ip"))
        End If

        If (ht.Contains("server_port")) Then
            m_sServerPort = CStr(ht("server_port"))
        End If

        If (ht.Contains("login")) Then
            m_slogin = CStr(ht("login"))
        End If

        If (ht.Contains("password")) Then
            m_sPassword = CStr(ht("password"))
        End If

        If (ht.Contains("only_active_badges")) Then
            m_bOnlyActiveBadges = CBool(ht("only_active_badges"))
        End If

        If (ht.Contains("only_active_cards")) Then
            m_bOnlyActiveCards = CBool(ht("only_active_cards"))
        End If

        If (ht.Contains("company_codes_filter")) Then
            m_sCompanyCodesFilter = CStr(ht("company_codes_filter"))
        End If

        If (ht.Contains("clearance_codes_user")) Then
            m_sClearanceCodesUser = CStr(ht("clearance_codes_user"))
        End If

        If (ht.Contains("exclude_badges_starting_with")) Then
            m_sExcludeBadgeFilter = CStr(ht("exclude_badges_starting_with"))
        End If

        If (ht.Contains("area_name_filter")) Then
            m_sAreaNameFilter = CStr(ht("area_name_filter"))
        End If

        If (ht.Contains("reader_name_filter")) Then
            m_sReaderNameFilter = CStr(ht("reader_name_filter"))
        End If

        If (ht.Contains("clearance_code_name_filter")) Then
            m_sClearanceCodeNameFilter = CStr(ht("clearance_code_name_filter"))
        End If

        If (ht.Contains("page_size")) Then
            m_iPageSize = CInt(ht("page_size"))
        End If

        ' This must come after the page_size read. With page_size=50 and no pictures_page_size,
        ' pictures page at 50. With neither key, both stay -1.
        If (ht.ContainsKey("pictures_page_size")) Then
            m_iPicturePageSize = CInt(ht("pictures_page_size"))
        Else
            m_iPicturePageSize = m_iPageSize
        End If

        If (ht.ContainsKey("custom_blob_type")) Then
              m_sCustomBlobType = CStr(ht("custom_blob_type"))
        End If

        If (ht.Contains("disable_pictures")) Then
            m_bDisablePictures = CBool(ht("disable_pictures"))
        End If

        If (ht.Contains("last_name_filter")) Then
            m_sLastNameFilter = CStr(ht("last_name_filter"))
        End If

        If (ht.Contains("exclude_badge_field_name")) Then
            m_sExcludeBadgeFieldName = CStr(ht("exclude_badge_field_name"))
        End If

        If (ht.Contains("reader_hardware_classes")) Then
            m_sReaderHardwareClasses = CType(ht("reader_hardware_classes"), String)
        End If

        If (ht.Contains("use_https")) Then
            m_bUseHttps = CBool(ht("use_https"))
        End If

        If (ht.Contains("no_groups_data")) Then
            m_bNoGroupsData = CBool(ht("no_groups_data"))
        End If

        If (ht.Contains("signalr_user")) Then
            m_sSignalREventsUser = CStr(ht("signalr_user"))
        End If

        If (ht.Contains("signalr_workstation")) Then
            m_sSignalREventsWorkstation = CStr(ht("signalr_workstation"))
        End If

        ' "trace_signalr" drives both this flag and m_bTraceSignalR further down.
        If (ht.ContainsKey("trace_signalr")) Then
            m_bTraceSignalREvents = CBool(ht("trace_signalr"))
        Else
            m_bTraceSignalREvents = False
        End If

        If ht.ContainsKey("signalr_events_port") Then
            ' The value is assigned without CStr/CBool, so it depends on VB implicit conversion of
            ' the stored object. The same holds for the other ContainsKey branches that follow.
            m_sSignalREventsPort = ht("signalr_events_port")
        Else
            m_sSignalREventsPort = "8735"
        End If

        If ht.ContainsKey("signalr_events_https") Then
            m_bSignalREventsHttps = ht("signalr_events_https")
        Else
            m_bSignalREventsHttps = False
        End If

        If ht.ContainsKey("signalr_data_change_https") Then
            m_bSignalRDataChangeHttps = ht("signalr_data_change_https")
        Else
            m_bSignalRDataChangeHttps = False
        End If

        If ht.ContainsKey("trace_signalr_data_changes") Then
            m_bTraceSignalRDataChange = ht("trace_signalr_data_changes")
        Else
            m_bTraceSignalRDataChange = False
        End If

        If ht.ContainsKey("signalr_data_change_user") Then
            m_sSignalRDataChangeUserName = ht("signalr_data_change_user")
        Else
            m_sSignalRDataChangeUserName = ""
        End If

        If ht.ContainsKey("signalr_data_change_port") Then
            m_sSignalRDataChangePort = ht("signalr_data_change_port")
        Else
            m_sSignalRDataChangePort = "8736"
        End If

        If ht.ContainsKey("signalr_events_enabled") Then
            m_bSignalREventsEnabled = ht("signalr_events_enabled")
        Else
            m_bSignalREventsEnabled = True
        End If

        If ht.ContainsKey("signalr_data_changes_enabled") Then
            m_bSignalRDataChangesEnabled = ht("signalr_data_changes_enabled")
        Else
            m_bSignalRDataChangesEnabled = True
        End If

        If (ht.Contains("use_prowatch_doors")) Then
            m_bUseProwatchDoors = CBool(ht("use_prowatch_doors"))
        End If

        If ht.ContainsKey("use_local_grants") Then
            m_bUseLocalGrants = CBool(ht("use_local_grants"))
        End If

        If (ht.Contains("verbose_api_data")) Then
            m_bOverlyVerboseAPIData = CBool(ht("verbose_api_data"))
        Else
            m_bOverlyVerboseAPIData = False
        End If

        If ht.ContainsKey("trace_signalr") Then
            m_bTraceSignalR = CBool(ht("trace_signalr"))
        Else
            m_bTraceSignalR = False
        End If

        If ht.ContainsKey("rest_timeout") Then
            ' Assigned through implicit conversion to Integer. A missing key yields 0 rather than
            ' the field's initial 120.
            m_iRESTTimeout = ht("rest_timeout")
        Else
            m_iRESTTimeout = 0
        End If

        ' The list is rebuilt from scratch whenever the key is present, so zones from an earlier
        ' call are discarded.
        If ht.ContainsKey("occupant_zones") Then
            m_sOccupantZones = CType(ht("occupant_zones"), String)
            m_sLstOccupantZones = New List(Of String)
            Dim lstZoneIds As New List(Of String)
            For Each sZoneId As String In If(m_sOccupantZones, "").Split(","c)
                Dim iZoneId As Integer
                ' Only entries that parse as integers reach the SQL text. For example, "3, x ,7"
                ' yields "3" and "7", and the non-numeric piece is dropped.
                If Integer.TryParse(sZoneId.Trim(), iZoneId) Then lstZoneIds.Add(iZoneId.ToString())
            Next
            ' Only zones that have a non-empty external_id are returned. Those IDs are what the
            ' occupancy code stores.
            Dim drSet As DataRowCollection = g_dbConn.GetDataRowsBySQL("SELECT * from zones where external_id IS NOT NULL AND external_id <> '' AND ID IN (" & String.Join(",", lstZoneIds) & ")", Nothing, Nothing, "")
            If Not drSet Is Nothing Then
                For Each dr As DataRow In drSet
                    If Not dr Is Nothing Then
                        Dim sExtID As String = modGeneral.NullToString(dr("external_id"), "")
                        ' Rows whose external_id is null or blank after NullToString are skipped
                        ' as an extra guard beyond the SQL filter.
                        If Not String.IsNullOrWhiteSpace(sExtID) Then
                            m_sLstOccupantZones.Add(sExtID)
                        End If
                    End If
                Next
            End If
        End If

        If ht.ContainsKey("debug_occupancy") Then
            m_bDebugOccupancy = CBool(ht("debug_occupancy"))
        End If

        If ht.ContainsKey("debug_logdev_info") Then
            m_bDebugLogDevInfo = CBool(ht("debug_logdev_info"))
        End If

        If ht.ContainsKey("pull_unknown_users") Then
            m_bPullUnknownBadges = CBool(ht("pull_unknown_users"))
        End If

        If ht.ContainsKey("pictures_outside_users") Then
            m_bPicturesOutsideUsers = CBool(ht("pictures_outside_users"))
        End If

        If ht.ContainsKey("assume_zones_outside") Then
            m_bAssumeZonesOutside = CBool(ht("assume_zones_outside"))
        End If

        If ht.ContainsKey("server_time_offset") Then
            m_dblServerTimeOffset = CDbl(ht("server_time_offset"))
        End If

        If ht.Contains("reader_name_filter") Then
            m_sReadersNameFilter = CStr(ht("reader_name_filter"))
        End If

        If ht.ContainsKey("secondary_reader_names") Then
            m_lstSecondaryReaders.Clear()
            ' Names are separated by semicolons and empty pieces are skipped. For example,
            ' "Aux;;Rear" gives "Aux" and "Rear". Surrounding spaces are kept.
            For Each sItem As String In CType(ht("secondary_reader_names").Split(";"), String())
                If Not String.IsNullOrEmpty(sItem) Then
                    m_lstSecondaryReaders.Add(sItem)
                End If
            Next
        End If

        ' This also applies when the key is missing, or when it contained only separators.
        If m_lstSecondaryReaders.Count = 0 Then
            'Default secondary reader name
            m_lstSecondaryReaders.Add("Secondary Reader")
        End If

        If ht.ContainsKey("event_types") Then
            ' Entries are comma-separated. Whitespace-only entries are dropped, but kept entries
            ' are not trimmed, so "10, 20" stores "10" and " 20".
            Dim sEventTypes As String() = ht("event_types").ToString().Split(",")
            ' Cleared only when the key exists. Otherwise the previously configured event types
            ' stay in effect.
            m_lstEventTypes.Clear()

            For Each s As String In sEventTypes
                If (Not String.IsNullOrWhiteSpace(s)) Then
                    m_lstEventTypes.Add(s)
                End If
            Next
        End If

        If ht.ContainsKey("customFields") Then
            m_htUserCustomFields = ht("customFields")
        End If

    End Sub

    Public Overrides Function ShowSettingsForm() As DialogResult
        ' The form edits the base m_htSettings table and gets the database connection. Its
        ' DialogResult is passed straight back to the caller.
        Dim GetForm As New frmProwatchRESTDataManager()
        Return GetForm.ShowProwatchDataSetup(m_htSettings, g_dbConn)

    End Function

    ''' <summary>
    ''' Only LISTS.USERS yields fields. Every other list gets an empty list.
    ''' </summary>
    Public Overrides Function GetTableDataFields(ByVal iList As LISTS) As List(Of String)
        Dim lstFields As List(Of String) = New List(Of String)

        Try
            RaiseLoggedEvent("Grabbing Badges Data to get Custom Fields ", Logging.LOG_TYPE.INFORMATION)
            Select Case iList
                Case LISTS.USERS
                    ' One card is fetched through the paging endpoint, and the property names of
                    ' that single JSON object become the built-in field names.
                    Dim jaCards As JArray = GetAPIDataAsArray("badges/cards/paging/1/1", 0, 0)
                    If (Not jaCards Is Nothing) AndAlso (jaCards.Count > 0) Then
                        Dim jt As JObject = CType(jaCards.First, JObject)
                        Dim p As JProperty
                        For Each p In jt.Properties()
                            ' CustomBadgeFields is a nested container rather than a single field.
                            ' Its column names are added separately from the BadgeFields endpoint
                            ' below.
                            If (Not p.Name.Equals("CustomBadgeFields")) Then
                                lstFields.Add(p.Name)
                            End If
                        Next
                    Else
                        ' With no badge available, the built-in names are missing. The custom
                        ' badge field names are still fetched and returned.
                        Logging.DatabaseLogger.AddToDatabaseLog("Error in GetTableDataFields : No badges found ", Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.SYSTEM)
                    End If

                    'Add Custom Field Names
                    Dim jaBadgeFields As JArray = GetAPIDataAsArray("BadgeFields", 0, 0)
                    If (Not jaBadgeFields Is Nothing) Then
                        If (jaBadgeFields.Count > 0) Then
                            For Each jt As JObject In jaBadgeFields
                                ' Each BadgeFields entry contributes its ColumnName. An entry
                                ' without ColumnName would throw and land in the Catch with the
                                ' names gathered so far.
                                lstFields.Add(jt("ColumnName").ToString)
                            Next
                        End If
                    End If

                    GetTableDataFields = lstFields
                Case Else
                    Return New List(Of String)
            End Select
        Catch ex As Exception
            ' On any exception the error is logged and the partially filled list is returned,
            ' never Nothing.
            Logging.DatabaseLogger.AddToDatabaseLog("Error in GetTableDataFields : " & ex.Message, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.SYSTEM)
            GetTableDataFields = lstFields
        End Try

        ' Whatever the USERS branch or the Catch produced, the result ends up as lstFields. Only
        ' the Case Else Return leaves earlier.
        GetTableDataFields = lstFields
    End Function

    Public Overrides Function ProcessMessageQueueSoftwareEventList(ByVal obj As Object, ByRef lst As List(Of BaseData), ByVal conn As Common.DbConnection, ByVal trans As Common.DbTransaction, ByRef sErr As String) As Boolean
        ' The queued payload is first turned back into a typed object. The type checks below then
        ' pick the handler.
        Dim obj_pro = DeserializeSoftwareEventObject(obj)
        Dim lRet As Boolean = False

        ' If the object is neither a PwEvent nor an AuditLog, no handler runs and lRet stays
        ' False, so the error below is logged with whatever sErr holds.
        If (TypeOf obj_pro Is HoneywellAccess.ProWatch.PWDataModel.DataContracts.PwEvent) Then
            ' The caller's connection and transaction are passed through, so the handler's
            ' database work joins the queue processor's transaction.
            lRet = RunSoftwareEventforProwatch(obj_pro, conn, trans, lst, sErr)
        ElseIf (TypeOf obj_pro Is Honeywell.ProWatch.Audit.DataModels.AuditLog) Then
            lRet = RunAuditLogEventForProwatch(obj_pro, conn, trans, lst, sErr)
        End If

        If Not lRet Then
            RaiseLoggedEvent("Error Processing Software Event:" & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        End If
        Return lRet


    End Function

    Public Overrides Function ProcessSoftwareEvent(obj As Object, lType As LISTS, ByRef lBaseData As List(Of BaseData), bRemoveEvent As Boolean, ByRef sErr As String) As Boolean

        Dim bRet As Boolean = False
        Dim conn As Common.DbConnection = Nothing
        Try
            ' Unlike the message-queue path, this method opens its own connection and passes no
            ' transaction. Each handler write therefore stands on its own.
            conn = g_dbConn.CreateDbConnection("")
            conn.Open()

            ' The object arrives already typed here, so no deserialization step is needed before
            ' dispatch.
            If (TypeOf obj Is HoneywellAccess.ProWatch.PWDataModel.DataContracts.PwEvent) Then
                bRet = RunSoftwareEventforProwatch(obj, conn, Nothing, lBaseData, sErr)
            ElseIf (TypeOf obj Is Honeywell.ProWatch.Audit.DataModels.AuditLog) Then
                bRet = RunAuditLogEventForProwatch(obj, conn, Nothing, lBaseData, sErr)
            End If

            If Not bRet Then
                RaiseLoggedEvent("Error Processing Software Event: " & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
            End If
        Catch ex As Exception
            ' An exception leaves bRet False, so the mapped data is not raised. Post-processing
            ' still runs on lBaseData.
            RaiseLoggedEvent("Exception in ProcessSoftwareEvent: " & GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)
        Finally
            ' The Finally block closes and disposes the connection whether the handler succeeded,
            ' failed or threw.
            If Not conn Is Nothing Then
                If conn.State = System.Data.ConnectionState.Open Then conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        ' What the event mapped is raised (as the message queue's path does); the result comes from post-processing
        ' lBaseData.
        If bRet Then RaiseMessageQueueDataChanged(lBaseData)
        Return PostProcessMessageQueueEvents(lBaseData)

    End Function

    Public Overrides Function UpdateOccupancy(ByVal sender As Object) As Boolean
        ' The method defaults to success, so when m_bPullOccupancy is off it returns True without
        ' contacting the server.
        UpdateOccupancy = True
        Dim sErr As String = ""
        If (m_bPullOccupancy) Then
            ' The result of UpdateOccupancyFromPW becomes the return value. A failure is logged
            ' with the error text that method filled in.
            UpdateOccupancy = UpdateOccupancyFromPW(sErr)
            If Not UpdateOccupancy Then
                RaiseLoggedEvent("Error updating PW DTU occupancy: " & sErr, Logging.LOG_TYPE.ERROR)
            End If
        End If
    End Function

End Class
