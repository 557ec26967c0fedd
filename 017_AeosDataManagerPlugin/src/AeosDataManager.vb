' Mirrors an access-control server into the local database by sending SOAP requests and raising
' events from the base class. SetSettings reads connection, field-mapping, event, IP badge and
' socket interface settings into fields, then restarts the activity-sending object so it runs with
' them. UpdateTables first runs UpdatePartialTables (zones, readers, time zones, doors, badge
' types and groups) and then users and badges, and each step runs only if every earlier step
' succeeded. Each update builds a request with getSoapRequestXml and sends it with
' callSoapRequest. It maps the XML nodes in the response into BaseData lists and passes them to
' the Raise...Updated and Raise...Removed events instead of writing rows itself. GetStatus asks
' the server for its version, and ParseAeosVersion splits that version into the numbers used for
' version checks.
Imports System.IO
Imports System.Linq
Imports System.Net.Security
Imports System.Net.WebRequestMethods
Imports System.Threading
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.XPath
Imports DataManagerBase
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.cDb
Imports Ralvaria.Utilities.modGeneral
Imports UpdateStatus = DataManagerBase.modDataManagerEnums.UPDATE_STATUS

Partial Public Class AeosDataManager
    Inherits DataManagerBase.cBaseDataManager

    ''' <summary>
    ''' Connection defaults. SetSettings replaces each one only when it finds the matching key.
    ''' </summary>
    Private m_sServerIP As String = "localhost"
    Private m_iServerPort As Integer = "8443"
    Private m_sLogin As String = "admin"
    Private m_sPassword As String = "<password>"
    ''' <summary>
    ''' Paging switch and page size, set from the enable_paging and page_size keys.
    ''' </summary>
    Private m_bEnableUserPaging As Boolean = True
    Private m_iMaxNumberUserRecords As Integer = 50
    ''' <summary>
    ''' Field-mapping tables for each person type. SetSettings replaces each whole Hashtable with
    ''' the one stored in the settings and does not merge them.
    ''' </summary>
    Private m_htVisitorFields As New Hashtable
    Private m_htEmployeeFields As New Hashtable
    Private m_htContractorFields As New Hashtable
    Private m_iEventsPort As Integer = 8035  ' Port for TCP connection for event subscriptions
    ''' <summary>
    ''' Access event codes from valid_access_events. SetSettings adds a single default code only
    ''' when this list ends up empty.
    ''' </summary>
    Private m_lstValidAPBEvents As New List(Of String)
    Private m_dtLastActivitySync As Date = DateTime.UtcNow.AddDays(-1)
    Private m_iMinNumHours As Integer = 4
    Private m_bAutoAssignEntrances As Boolean = False
    ''' <summary>
    ''' These stay -1 until outside_area_id and inside_area_id are set.
    ''' </summary>
    Private m_iOutsideAreaId As Integer = -1
    Private m_iInsideAreaID As Integer = -1

    Private m_bDebugData As Boolean = False
    ''' <summary>
    ''' Keyed by "IPBadgeType;CardType;DoorOrReader" and filled from ip_badge_settings. It is
    ''' cleared and rebuilt on every SetSettings call.
    ''' </summary>
    Private m_htIPBadgeSettings As New Hashtable
    ''' <summary>
    ''' Keyed by CardType alone and filled from socket_interface_settings. It is cleared and rebuilt
    ''' on every SetSettings call.
    ''' </summary>
    Private m_htSocketInterfaceSettings As New Hashtable
    Private m_iActivityTimeout As Integer = 600  ' Default value for the activity timeout
    Private m_iDefaultIdentifierType As Integer = -1  ' Default value for the default identifier types for socket interface and IP Badge activities
    Private m_bVerboseTCP As Boolean = False
    Private m_bUseIPBadge As Boolean = False
    Private m_bFallbackToSocketInterface As Boolean = True
    ''' <summary>
    ''' Version text from the last GetStatus call. ParseAeosVersion fills the three numeric fields
    ''' below from it.
    ''' </summary>
    Private m_sAeosVersion As String = ""
    Private m_iAeosMajorVersion As Integer = 0
    Private m_iAeosMinorVersion As Integer = 0
    Private m_iAeosBuildVersion As Integer = 0
    Private m_lstIdentifiesTypesSelected As New List(Of String)
    Private m_iEventsUserSearchLimit As Integer = 5
    Private m_bDownloadPicturesInEvents As Boolean = True
    Private m_bSendSocketsToAccessPoints As Boolean = False

    Private m_bProcessUsersInBadgeIssueEvents As Boolean = True

    Private m_bPullContactPersonsForUsers As Boolean = False

    Private m_bProcessProfileUpdateEvents As Boolean = False
    Private m_bDeleteUserInBadgeDeleteEvents As Boolean = False
    Private m_sEventFilter As String = ""
    Private m_bEnableEventFilter As Boolean = False
    Private m_sUserEventFilter As String = ""
    Private m_bEnableUserEventFilter As Boolean = False
    Private m_iModificatioDateFilterMins As Integer = 0
    Private m_bSearchUsersInEventsWithName As Boolean = False

    ''' <summary>
    ''' Returns one row per door that is not deleted, with its exit and entry readers and the ids
    ''' and names of both of its zones. The left joins keep a door even when it has no matching
    ''' reader. A reader matches only if it has an external id and is not deleted, so those reader
    ''' columns come back null otherwise.
    ''' </summary>
    Private Const sSQLReadersXPE As String = "select r_exit.external_id as exitReader, r_exit.id as exitReaderId,r_exit.name as exitReaderName,
    r_entry.external_id as entryReader,r_entry.id as entryReaderId,r_entry.name as entryReaderName,
    d.id as doorId,d.zone_1_id,d.zone_2_id,(select name from zones where id = d.zone_1_id) as zone_1_name,
    (select name from zones where id = d.zone_2_id) as zone_2_name from doors d
    left join readers r_entry on r_entry.id= d.external_entry_reader_id and r_entry.external_id is not null and r_entry.deleted_at is null
    left join readers r_exit on d.external_exit_reader_id = r_exit.id and r_exit.external_id is not null and r_exit.deleted_at is null where d.deleted_at is null"

    Private m_SubscriptionClient As AEOSNedapThreadedTCPClient = Nothing

    Private sDirectionUnknown As String = "0"
    Private sDirectionIn As String = "1"
    Private sDirectionOut As String = "2"
    Public Overrides Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE
        Return modDataManagerEnums.DATAMANAGER_TYPE.AEOS
    End Function

    ''' <summary>
    ''' Each key is optional and overwrites its own field. When a key is absent, the field keeps
    ''' whatever an earlier call set. The exceptions are the IP badge, socket interface and
    ''' identifier type collections, which are cleared and rebuilt on each call. Values go through
    ''' CInt, CBool and CType, so a value of the wrong type throws out of this method.
    ''' </summary>
    Public Overrides Sub SetSettings(ByVal ht As System.Collections.Hashtable, ByVal dbConn As cDb)
        MyBase.SetSettings(ht, dbConn)

        If m_htSettings.Contains("server_ip") Then m_sServerIP = CStr(m_htSettings("server_ip"))
        If m_htSettings.Contains("server_port") Then m_iServerPort = CInt(m_htSettings("server_port"))
        If m_htSettings.Contains("login") Then m_sLogin = CStr(m_htSettings("login"))
        If m_htSettings.Contains("password") Then m_sPassword = CStr(m_htSettings("password"))
        If m_htSettings.Contains("enable_paging") Then m_bEnableUserPaging = CBool(m_htSettings("enable_paging"))
        If m_htSettings.Contains("page_size") Then m_iMaxNumberUserRecords = CInt(m_htSettings("page_size"))
        If m_htSettings.Contains("emp_fields") Then m_htEmployeeFields = CType(m_htSettings("emp_fields"), Hashtable)
        If m_htSettings.Contains("visitor_fields") Then m_htVisitorFields = CType(m_htSettings("visitor_fields"), Hashtable)
        If m_htSettings.Contains("contractor_fields") Then m_htContractorFields = CType(m_htSettings("contractor_fields"), Hashtable)
        If m_htSettings.Contains("events_port") Then m_iEventsPort = CInt(m_htSettings("events_port"))

        If m_htSettings.Contains("outside_area_id") Then m_iOutsideAreaId = CInt(m_htSettings("outside_area_id"))
        If m_htSettings.Contains("inside_area_id") Then m_iInsideAreaID = CInt(m_htSettings("inside_area_id"))

        If m_htSettings.Contains("auto_assign_entrance_areas") Then m_bAutoAssignEntrances = CBool(m_htSettings("auto_assign_entrance_areas"))

        If m_htSettings.Contains("valid_access_events") Then
            ' The codes are separated by commas. An empty setting still splits into one empty
            ' entry, so the count check below does not add the default code in that case.
            Dim sAccessEvents = m_htSettings("valid_access_events").ToString().Split(","c)
            m_lstValidAPBEvents = New List(Of String)(sAccessEvents)
        End If

        ' This default applies when the key is missing and no earlier call loaded any codes.
        If m_lstValidAPBEvents.Count = 0 Then
            m_lstValidAPBEvents.Add("1015") 'Valid Access Entry Card Granted event "entry grant"
        End If

        If m_htSettings.Contains("debug_data") Then m_bDebugData = CBool(m_htSettings("debug_data"))

        If m_htSettings.Contains("activity_timeout") Then m_iActivityTimeout = CInt(m_htSettings("activity_timeout"))

        If m_htSettings.Contains("default_identifier_type") Then m_iDefaultIdentifierType = CInt(m_htSettings("default_identifier_type"))

        ' Send_socket_activities_to_access_points 
        If m_htSettings.ContainsKey("send_socket_activities_to_access_points") Then
            m_bSendSocketsToAccessPoints = CBool(m_htSettings("send_socket_activities_to_access_points"))
        End If

        ' IP Badge settings
        m_htIPBadgeSettings.Clear()
        If m_htSettings.Contains("ip_badge_settings") Then
            Dim sIPBadgeSettings = CStr(m_htSettings("ip_badge_settings"))

            If m_bDebugData Then
                RaiseLoggedEvent("IPBadge Settings: " + vbNewLine + sIPBadgeSettings, Logging.LOG_TYPE.DEBUG)
            End If

            ' Multiple card types can be configured and each type has an activity and a list of doors per activity type
            Dim sCardTypes As String() = sIPBadgeSettings.Split(Convert.ToChar(8))

            For Each sCardType In sCardTypes
                sCardType = sCardType.Trim()

                If Not String.IsNullOrWhiteSpace(sCardType) Then
                    Dim writer As New XmlSerializer(GetType(IPBadgeInterfaceModel))
                    Dim file As New System.IO.StringReader(sCardType)

                    ' If the XML is malformed, Deserialize throws. Nothing catches that here, so
                    ' SetSettings stops before it reads the later settings or restarts the
                    ' activity object.
                    Dim objIPBadgeInterfaceModel As IPBadgeInterfaceModel = CType(writer.Deserialize(file), IPBadgeInterfaceModel)

                    ' Since external_id for Reader is null on static badge (Flat Badge), so just store the activity known in this case
                    Dim htKey As String = objIPBadgeInterfaceModel.IPBadgeType + ";" + objIPBadgeInterfaceModel.CardType + ";" + objIPBadgeInterfaceModel.DoorOrReader
                    ' Entries that share the same type, card type and door-or-reader overwrite
                    ' each other, so the last one in the setting wins.
                    m_htIPBadgeSettings(htKey) = objIPBadgeInterfaceModel
                End If
            Next


        End If

        ' Socket Interface settings
        m_htSocketInterfaceSettings.Clear()
        If m_htSettings.Contains("socket_interface_settings") Then
            Dim sSocketInterfaceSettings = CStr(m_htSettings("socket_interface_settings"))

            If m_bDebugData Then
                RaiseLoggedEvent("SocketInterfaceSettings Settings: " + vbNewLine + sSocketInterfaceSettings, Logging.LOG_TYPE.DEBUG)
            End If

            ' Multiple card types can be configured and each type has an activity and a list of doors per activity type
            Dim sCardTypes As String() = sSocketInterfaceSettings.Split(Convert.ToChar(8))

            For Each sCardType In sCardTypes
                sCardType = sCardType.Trim()

                If Not String.IsNullOrWhiteSpace(sCardType) Then
                    Dim writer As New XmlSerializer(GetType(SocketInterfaceModel))
                    Dim file As System.IO.StringReader = New System.IO.StringReader(sCardType)

                    Dim objSocketInterfaceModel As SocketInterfaceModel = CType(writer.Deserialize(file), SocketInterfaceModel)
                    ' Keyed by card type alone, so when two entries name the same card type only
                    ' the later one is kept.
                    m_htSocketInterfaceSettings(objSocketInterfaceModel.CardType) = objSocketInterfaceModel
                End If
            Next

        End If

        'Verbose_tcp 
        If m_htSettings.Contains("verbose_tcp") Then m_bVerboseTCP = CBool(m_htSettings("verbose_tcp"))

        'Use ip badge
        If m_htSettings.Contains("use_ip_badge") Then m_bUseIPBadge = CBool(m_htSettings("use_ip_badge"))

        'Card types associated with IP Badge ip badge fallback to socket interface
        If m_htSettings.Contains("ip_badge_fallback_to_socket_interface") Then m_bFallbackToSocketInterface = CBool(m_htSettings("ip_badge_fallback_to_socket_interface"))

        'Identifier_types_selected
        m_lstIdentifiesTypesSelected.Clear()
        If m_htSettings.Contains("identifier_types_selected") Then
            Dim sTypes = CStr(m_htSettings("identifier_types_selected"))
            ' Uses the same separator as the IP badge and socket interface settings. Entries are
            ' trimmed, and blank ones are dropped.
            Dim sTypeArray As String() = sTypes.Split(Convert.ToChar(8))

            For Each sType In sTypeArray
                sType = sType.Trim()
                If Not String.IsNullOrWhiteSpace(sType) Then
                    m_lstIdentifiesTypesSelected.Add(sType)
                End If
            Next sType
        End If

        'Events_user_search_limit
        If m_htSettings.Contains("events_user_search_limit") Then m_iEventsUserSearchLimit = CInt(m_htSettings("events_user_search_limit"))

        ' Download pictures in events 
        If m_htSettings.Contains("download_pictures_in_events") Then m_bDownloadPicturesInEvents = CBool(m_htSettings("download_pictures_in_events"))

        ' process_users_in_badge_issue_events 
        If m_htSettings.Contains("process_users_in_badge_issue_events") Then m_bProcessUsersInBadgeIssueEvents = CBool(m_htSettings("process_users_in_badge_issue_events"))

        ' pull_contact_persons_for_users 
        If m_htSettings.Contains("pull_contact_persons_for_users") Then m_bPullContactPersonsForUsers = CBool(m_htSettings("pull_contact_persons_for_users"))

        ' enable event filter
        If m_htSettings.Contains("enable_event_filter") Then m_bEnableEventFilter = CBool(m_htSettings("enable_event_filter"))

        'event filter
        If m_htSettings.Contains("event_filter") Then m_sEventFilter = CStr(m_htSettings("event_filter"))

        ' enable user event filter
        If m_htSettings.Contains("enable_user_event_filter") Then m_bEnableUserEventFilter = CBool(m_htSettings("enable_user_event_filter"))

        'user event filter
        If m_htSettings.Contains("user_event_filter") Then m_sUserEventFilter = CStr(m_htSettings("user_event_filter"))

        ' Process_profile_update_events setting
        If m_htSettings.Contains("process_profile_update_events") Then m_bProcessProfileUpdateEvents = CBool(m_htSettings("process_profile_update_events"))

        ' m_iModificatioDateFilterMins
        If m_htSettings.Contains("modification_date_filter_mins") Then m_iModificatioDateFilterMins = CInt(m_htSettings("modification_date_filter_mins"))

        If m_htSettings.Contains("delete_user_in_badge_delete_events") Then m_bDeleteUserInBadgeDeleteEvents = CBool(m_htSettings("delete_user_in_badge_delete_events"))

        If m_htSettings.Contains("search_users_in_events_with_name") Then m_bSearchUsersInEventsWithName = CBool(m_htSettings("search_users_in_events_with_name"))
        ' If the socket is already created, then call it again to set new settings
        StopActivitySendingObject()

        ' Start the TCP socket thread
        If m_bActivitiesToDM Then
            ' A failed start is only logged, and SetSettings still returns normally.
            If Not StartActivitySendingObject() Then
                RaiseLoggedEvent("Error Logging into InterfaceServer", Logging.LOG_TYPE.ERROR)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the setup dialog with the shared settings table and database connection and returns
    ''' the dialog's result.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As System.Windows.Forms.DialogResult
        Dim sf As New frmAeosDataManager
        Return sf.ShowAeosDataSetup(m_htSettings, g_dbConn)
    End Function

    ''' <summary>
    ''' Each step runs only while all earlier steps succeeded, so the first failure skips the rest.
    ''' Doors are updated after zones and readers, because door rows refer to zones and readers by
    ''' id (see sSQLReadersXPE). sErr is local here and is never logged.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(ByVal sender As Object) As Boolean
        Dim bSuccess As Boolean = False
        RaiseLoggedEvent("Partial Table Update Begin:  " & Now.ToLongTimeString(), Logging.LOG_TYPE.VERBOSE)

        Dim sErr As String = ""

        'Start with setting everything to successful.
        bSuccess = True

        If bSuccess Then bSuccess = UpdateZones(sErr)
        If bSuccess Then bSuccess = UpdateReaders(sErr)
        If bSuccess Then bSuccess = UpdateTimeZonesAndIntervals(sErr)
        If bSuccess Then bSuccess = UpdateDoors(sErr)
        If bSuccess Then bSuccess = UpdateBadgeTypes(sErr)
        If bSuccess Then bSuccess = UpdateGroupsAndGroupReaders(sErr)

        RaiseLoggedEvent("Partial Table Update Finish:  " & Now.ToLongTimeString(), Logging.LOG_TYPE.VERBOSE)
        Return bSuccess
    End Function

    Public Overrides Function UpdateTables(ByVal sender As Object) As Boolean
        Dim bSuccess As Boolean = False

        RaiseLoggedEvent("Full Table Update Begin:  " & Now.ToLongTimeString(), Logging.LOG_TYPE.VERBOSE)
        Dim sErr As String = ""

        ' Users and badges are pulled only after the partial update succeeds. The error logged
        ' below holds only what the user and badge steps wrote, because UpdatePartialTables uses
        ' its own sErr.
        bSuccess = UpdatePartialTables(sender)
        'then get the users, their groups and pictures
        If bSuccess Then bSuccess = UpdateUsersAndGroupsUsersAndPictures(sErr)
        If bSuccess Then bSuccess = UpdateBadges(False, Nothing, sErr)

        If Not bSuccess Then
            RaiseLoggedEvent("Error in UpdateTables for Nedap: " & sErr, Logging.LOG_TYPE.ERROR)
        End If

        RaiseLoggedEvent("Full Table Update Finish:  " & Now.ToLongTimeString(), Logging.LOG_TYPE.VERBOSE)

        Return bSuccess

    End Function

    ''' <summary>
    ''' On success, sErr holds the server's version text instead of an error message.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = False

        'Make sure that the GetStatus function has something in sErr when we return from this function.
        'Otherwise, the UI thinks that the status is unknown still.
        If (m_sLogin Is Nothing Or m_sPassword Is Nothing) Then
            sErr = "Username or password is empty"
        ElseIf (String.IsNullOrEmpty(m_sLogin) Or String.IsNullOrEmpty(m_sPassword)) Then
            sErr = "Username or password is empty"
        Else
            Try
                ' The version query doubles as the connection test. Any exception while building,
                ' sending or parsing it lands in the Catch, and its message becomes sErr.
                Dim xmlsoapstr As String = getSoapRequestXml("VersionSearchInfo", Nothing, Nothing, Nothing, -1, 1000)
                Dim result As String = callSoapRequest(xmlsoapstr, sErr)
                m_sAeosVersion = parseVersionResponse(result)

                ' This runs even when parsing gave an empty string. ParseAeosVersion then does
                ' nothing, so the major, minor and build values from before are kept.
                ParseAeosVersion()

                If Not String.IsNullOrEmpty(m_sAeosVersion) Then
                    sErr = m_sAeosVersion
                    bSuccess = True
                Else
                    bSuccess = False
                End If

            Catch ex As Exception
                sErr = ex.Message
                bSuccess = False
            End Try
        End If

        Return bSuccess

    End Function

    ''' <summary>
    ''' Only the major number is checked. Versions 2022.0 and 2023.4 both pass, and 2021.9 does not.
    ''' </summary>
    Private Function IsAEOS2022OrLater() As Boolean
        Return m_iAeosMajorVersion >= 2022
    End Function

    ''' <summary>
    ''' Parses the AEOS version number and sets the major, minor, and build values.
    ''' </summary>
    Private Sub ParseAeosVersion()

        ' For "2022.1.5" the fields become 2022, 1 and 5. A missing part leaves its field
        ' unchanged. A part that is present but not numeric sets its field to 0, because TryParse
        ' writes 0 when it fails.
        If Not String.IsNullOrEmpty(m_sAeosVersion) Then

            Dim aParts As String() = m_sAeosVersion.Split("."c)

            If aParts.Count > 0 Then Integer.TryParse(aParts(0), m_iAeosMajorVersion)
            If aParts.Count > 1 Then Integer.TryParse(aParts(1), m_iAeosMinorVersion)
            If aParts.Count > 2 Then Integer.TryParse(aParts(2), m_iAeosBuildVersion)

        End If

    End Sub

    ''' <summary>
    ''' Updates Occupancy values for all Zones.  Pulls users last zone from Nedap PresenceSearchApi.
    ''' </summary>
    Public Overrides Function UpdateOccupancy(sender As Object) As Boolean
        Dim bSuccess As Boolean = False

        RaiseLoggedEvent("Occupancy Update Begin:  " & Now.ToLongTimeString(), Logging.LOG_TYPE.VERBOSE)

        ' When occupancy pulling is turned off, this returns True without contacting the server.
        bSuccess = True
        If Me.m_bPullOccupancy Then
            bSuccess = UpdateUsersOccupancy()

            If bSuccess Then
                RaiseLoggedEvent("Successfully Updated XPE Occupancy: " + Now.ToLongTimeString(), Logging.LOG_TYPE.VERBOSE)
            Else
                RaiseLoggedEvent("Failed to Update XPE Occupancy: " + Now.ToLongTimeString(), Logging.LOG_TYPE.ERROR)
            End If
        End If

        RaiseLoggedEvent("Occupancy Update Finish:  " & Now.ToLongTimeString(), Logging.LOG_TYPE.VERBOSE)

        Return bSuccess
    End Function

    ''' <summary>
    ''' For every stored zone with an external id, this pages through the presence records for that
    ''' zone by name. It maps each CarrierPresence node with NedapMapUserLastZone, using the door
    ''' and reader tables loaded once at the start. It then raises a single UsersLastZoneUpdated
    ''' event with everything collected. It returns True if at least one page came back, even if a
    ''' later page or zone threw.
    ''' </summary>
    Public Function UpdateUsersOccupancy() As Boolean
        RaiseLoggedEvent("NedapUpdateOccupancyCount", Logging.LOG_TYPE.DEBUG)
        Dim result As Boolean = False
        Dim lstUsersLastZone = New List(Of BaseData)
        Dim htZoneListByName = New Hashtable

        Try
            Dim sErr As String = ""
            Dim strQuery2 As String = "SELECT name, id, external_id, external_entry_reader_id,external_exit_reader_id from doors where doors.deleted_at IS NULL"
            ' These tables are loaded once and shared by every mapping call below. Query errors
            ' are written to sErr, which is never checked.
            Dim dtDoor As DataTable = g_dbConn.GetDataTableBySQL(strQuery2, Nothing, Nothing, sErr)
            Dim dtReader As DataTable = g_dbConn.GetDataTableBySQL("SELECT id, name, timezone_info from readers where readers.deleted_at IS NULL ", Nothing, Nothing, sErr)

            Dim strQuery As String = "SELECT id, external_id, name from zones WHERE external_id IS NOT NULL AND deleted_at IS NULL"
            Dim dt As DataTable = g_dbConn.GetDataTableBySQL(strQuery, Nothing, Nothing, "")

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                For Each row As DataRow In dt.Rows
                    Dim AccessAreaName As String = row("name").ToString
                    Dim AccessAreaID As String = row("id").ToString
                    Dim iRecord = 0
                    Dim iPageSize = 100
                    ' Starting the end count at the page size makes the loop run its first pass.
                    Dim iEndRecord = iPageSize

                    ' Paging continues while the last page was full. A zone with 250 presences
                    ' reads 100 records at offset 0, 100 at offset 100, then 50 at offset 200, and
                    ' stops. A zone with exactly 200 needs one more, empty page before it stops.
                    While iEndRecord >= iPageSize
                        RaiseLoggedEvent("Getting the list CarrierPresenceSearchInfo: for " & AccessAreaName & " Record:" & iRecord & " PageSize:" & iPageSize, Logging.LOG_TYPE.DEBUG)
                        ' The search is filtered by the zone's name, not by its id.
                        Dim xmlsoapstr As String = getSoapRequestXml("CarrierPresenceSearchInfo", "PresenceSearchInfo", "EntranceZoneName", AccessAreaName, iRecord, iPageSize)
                        Dim sResult As String = callSoapRequest(xmlsoapstr, "")

                        If (Not sResult Is Nothing) Then
                            result = True
                            Dim xmlDoc As New XmlDocument()
                            xmlDoc.LoadXml(sResult)

                            Dim nsMgrDocument As XmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
                            nsMgrDocument.AddNamespace("aeosws", "http://www.nedap.com/aeosws/schema")
                            Dim xNodeList As XmlNodeList = xmlDoc.SelectNodes("//aeosws:CarrierPresence", nsMgrDocument)

                            iEndRecord = xNodeList.Count

                            For Each node As XmlNode In xNodeList
                                Dim userLastZone As UserLastZoneData = NedapMapUserLastZone(node, nsMgrDocument, AccessAreaID, dtDoor, dtReader)
                                If (Not userLastZone Is Nothing) Then
                                    lstUsersLastZone.Add(userLastZone)
                                End If
                            Next
                            ' The next start offset moves forward by the number of nodes actually
                            ' received.
                            iRecord = iRecord + iEndRecord

                        Else
                            Exit While
                        End If

                    End While
                Next
            End If

        Catch ex As Exception
            ' An exception stops all remaining zones, but the entries gathered so far are still
            ' raised below.
            RaiseLoggedEvent("Error while pulling or mapping occupancy count: " + GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)
        End Try

        If lstUsersLastZone.Count > 0 Then
            If lstUsersLastZone.Count > 0 Then
                RaiseUsersLastZoneUpdated(lstUsersLastZone, False)
            End If
        End If

        Return result
    End Function

    'Update Zones
    Public Function UpdateZones(ByRef sErr As String) As Boolean
        ' Fetches the entrance zones in one request with a limit of 1000 and maps each node with
        ' NedapMapZone, skipping any node it maps to Nothing. It raises removals and updates only
        ' after a successful fetch.
        Dim bSuccess As Boolean = False

        ' Added a hashtable to pass into DB layer - using a list instead.
        Dim lstAreas = New List(Of BaseData)

        RaiseLoggedEvent("NedapUpdateZones", Logging.LOG_TYPE.DEBUG)

        Try
            Dim xmlsoapstr As String = getSoapRequestXml("EntranceZoneSearchInfo", "EntranceZoneSearch", Nothing, Nothing, -1, 1000)
            Dim result As String = callSoapRequest(xmlsoapstr, "")

            If (Not result Is Nothing) Then
                Dim xmlDoc As New XmlDocument()
                xmlDoc.LoadXml(result)
                ' Create the xml namespace for parsing
                Dim nsMgrDocument As XmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
                nsMgrDocument.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
                nsMgrDocument.AddNamespace("aeosws", "http://www.nedap.com/aeosws/schema")
                ' The search covers the whole document, so EntranceZone elements at any depth are
                ' mapped.
                Dim xNodeList As XmlNodeList = xmlDoc.SelectNodes("//aeosws:EntranceZone", nsMgrDocument)

                For Each node As XmlNode In xNodeList
                    Dim areaDetail = NedapMapZone(node, nsMgrDocument)
                    If (Not areaDetail Is Nothing) Then
                        lstAreas.Add(areaDetail)
                    End If
                Next

            End If

            RaiseLoggedEvent(lstAreas.Count & " Area Added " & vbCrLf & sErr, Logging.LOG_TYPE.VERBOSE)
            ' Success means the server answered. A response with zero zones still counts as
            ' success.
            bSuccess = (Not result Is Nothing)

        Catch ex As Exception
            RaiseLoggedEvent("Error in NedapUpdateZones " & vbCrLf & GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)
            bSuccess = False
        End Try

        ' Removals are worked out only after a successful fetch, so a failed call never passes an
        ' empty list to GetDeletedRecords to compare against the stored zones.
        If (bSuccess = True) Then
            ' Passes the fetched zones to GetDeletedRecords for the zones table. Whatever it
            ' returns is raised as removed, and that happens before the updates are raised.
            Dim lstDeletedAreas = Me.GetDeletedRecords("zones", lstAreas, True, Nothing)

            If lstDeletedAreas.Count > 0 Then
                RaiseZonesRemoved(lstDeletedAreas)
            End If

            If lstAreas.Count > 0 Then
                RaiseZonesUpdated(lstAreas)
            End If

        End If
        Return bSuccess
    End Function


    Public Function UpdateReaders(ByRef sErr As String) As Boolean
        ' Follows the same flow as UpdateZones but for access points. It walks only the direct
        ' children of the AccessPointList element under soap:Body and raises reader events instead
        ' of zone events.
        Dim bSuccess As Boolean = False

        ' Added a hashtable to pass into DB layer - using a list instead.
        Dim lstReaders = New List(Of BaseData)


        RaiseLoggedEvent("NedapUpdateReaders", Logging.LOG_TYPE.DEBUG)

        Try
            Dim xmlsoapstr As String = getSoapRequestXml("AccessPointSearchInfo", "AccessPointInfo", Nothing, Nothing, -1, 1000)
            Dim result As String = callSoapRequest(xmlsoapstr, "")
            If (Not result Is Nothing) Then
                Dim xmlDoc As New XmlDocument()
                xmlDoc.LoadXml(result)
                Dim xmlRoot As XmlElement = xmlDoc.DocumentElement
                ' Create the xml namespace for parsing
                Dim nsMgrDocument As XmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
                nsMgrDocument.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
                nsMgrDocument.AddNamespace("aeosws", "http://www.nedap.com/aeosws/schema")
                ' If that path is missing, SelectSingleNode returns Nothing and reading ChildNodes
                ' throws. The Catch logs that, and the method returns False.
                Dim xNodeList As XmlNode = xmlRoot.SelectSingleNode("soap:Body/aeosws:AccessPointList", nsMgrDocument)

                ' xNodeList is "AccessPointList" node
                For Each node As XmlNode In xNodeList.ChildNodes
                    Dim readerDetail = NedapMapReaders(node, nsMgrDocument)
                    If (Not readerDetail Is Nothing) Then
                        lstReaders.Add(readerDetail)
                    End If
                Next
            End If

            RaiseLoggedEvent(lstReaders.Count & " AccessPoint Added " & vbCrLf & sErr, Logging.LOG_TYPE.VERBOSE)
            bSuccess = (Not result Is Nothing)

        Catch ex As Exception
            ' bSuccess is still False at this point, because it is assigned only as the last step
            ' of the Try.
            RaiseLoggedEvent("Error updating readers " & vbCrLf & GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)
        End Try

        If (bSuccess = True) Then
            ' Removal and update events follow the same order and the same success rule as in
            ' UpdateZones, here against the readers table.
            Dim lstDeletedAreas = Me.GetDeletedRecords("readers", lstReaders, True, Nothing)

            If lstDeletedAreas.Count > 0 Then
                RaiseReadersRemoved(lstDeletedAreas)
            End If

            If lstReaders.Count > 0 Then
                RaiseReadersUpdated(lstReaders)
            End If

        End If

        Return bSuccess
    End Function

End Class
