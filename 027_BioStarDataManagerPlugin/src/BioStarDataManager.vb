' Synchronizes a remote access-control server with the local database. SetSettings reads
' connection, paging, download and threading options from a settings hashtable. UpdateActivities
' drives GetActivitiesFromDM, which first caches local users, badges and the door/reader layout,
' then pages through the last 24 hours of access events from the server's REST event-search
' endpoint and maps each one to a local activity. ProcessEventObj handles single incoming events
' by type code, and runs user updates and access-event handling one at a time on the shared
' _lockObject. Mapped activities leave the class through RaiseActivitiesAdded for the paged pull,
' or RaiseMessageQueueDataChanged for single events.
Imports System.Threading
Imports System.Net.Sockets
Imports System.Data.Common
Imports WebSocket4Net

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RestSharp

Imports DataManagerBase
Imports DataManagerBase.modDataManagerEnums
Imports Ralvaria.Models
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities


Partial Public Class BioStarDataManager
    Inherits cBaseDataManager

    Protected m_BioStarDatabaseConnString As String
    Private BioStarConn As cDb = Nothing

    Private Const HDR_APACS_AUTH As String = "Apacs.Auth"
    Private Const HDR_USER_AGENT As String = "User-Agent"
    Private Const HDR_APACS_SESSION As String = "Apacs.Session"
    Private Const DISABLED_USER As String = "Disabled User"
    Private Const MUSTER_NAME As String = "Muster"
    Private Const ENTRY_DENIED_NAME As String = "Entry Denied"
    Private Const VERIFY_NAME As String = "Verify"
    Private Const DENIED_VERIFY_NAME As String = "Verify Denied"
    Private m_sFullImportName As String = "DEFAULT"
    Private m_sPartialImportName As String = ""
    Private m_sActivityImportName As String = ""

    ''' <summary>
    ''' Page size for the event search; the offset advances by the number of rows each page actually
    ''' returns.
    ''' </summary>
    Private Const PAGINATION_COUNT As Integer = 500

    Private m_sUserAgent As String = "XPressEntry/1.0"
    Private m_sSessionCookie As String = ""
    Private m_sBsSessionID As String = ""
    Private m_sServer As String = ""
    Private m_sServerPort As String = ""
    Private m_sSubDomain As String = ""

    Private m_sUserName As String = ""
    Private m_sPassword As String = ""
    'db parameters
    Private m_sDbserver As String = ""
    Private m_sDbport As String = ""
    Private m_sDbuser As String = ""
    Private m_sDbName As String = ""
    Private m_sDbpassword As String = ""
    Private m_bUseCloud As Boolean = False
    Private m_bOverlyVerboseAPIData As Boolean = False
    Private m_bDownloadPictures As Boolean = True
    Private m_bDownloadFingerprints As Boolean = False
    Private m_iTemplateType As Integer = -1
    Private m_sSSLCertPath As String = ""
    Private m_bIgnoreSSLErrors As Boolean = False
    Private m_iConcurrentThreads As Integer = 10

    Private tmr_APISessionRenew As System.Threading.Timer = Nothing
    Private m_timeoutSession As Integer = 0

    ''' <summary>
    ''' Shared, so one instance serves every data manager; any SetSettings call that carries
    ''' xpe_api_instance replaces it for all of them.
    ''' </summary>
    Private Shared m_cXPEClient As XPressEntry.IXPressEntryAPI = Nothing

    ''' <summary>
    ''' Shared lock, so UpdateUser and ProcessEvents calls are serialized across all instances, not
    ''' just within one.
    ''' </summary>
    Private Shared ReadOnly _lockObject As New Object()

    ''' <summary>
    ''' Returns one row per non-deleted door, with zone names looked up from zone_1_id and
    ''' zone_2_id; the left joins keep doors whose entry or exit reader is deleted or has no
    ''' external_id, leaving those reader columns null. Both activity paths pass this table to
    ''' MapActivityData.
    ''' </summary>
    Const sSQLReadersXPE As String = "select r_exit.external_id as exitReader, r_exit.id as exitReaderId,r_exit.name as exitReaderName,
      r_entry.external_id as entryReader,r_entry.id as entryReaderId,r_entry.name as entryReaderName,
      d.id as doorId,d.zone_1_id,d.zone_2_id,(select name from zones where id = d.zone_1_id) as zone_1_name,
     (select name from zones where id = d.zone_2_id) as zone_2_name from doors d
     left join readers r_entry on r_entry.id= d.external_entry_reader_id and r_entry.external_id is not null and r_entry.deleted_at is null
     left join readers r_exit on d.external_exit_reader_id = r_exit.id and r_exit.external_id is not null and r_exit.deleted_at is null where d.deleted_at is null"

    Private wsWatcher As WebSocket = Nothing
    Private m_bWebSocketSSL As Boolean = True


    Public Overrides Function GetDataManagerType() As DATAMANAGER_TYPE
        Return DATAMANAGER_TYPE.BIOSTAR '49
    End Function
    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As cDb)

        Const FUNCTION_NAME As String = "SetSettings"
        ' The connection-string keys below are read from m_htSettings rather than ht, so they
        ' depend on what this base call stored there.
        MyBase.SetSettings(ht, dbConn)

        If ht.Contains("server") Then
            m_sServer = ht("server")
        Else
            m_sServer = "localhost"
        End If

        If Me.m_htSettings.Contains("DbConnectionString") Then
            m_BioStarDatabaseConnString = Me.m_htSettings.Item("DbConnectionString")
        End If

        If Me.m_htSettings.Contains("ConnStringPassword") Then
            m_BioStarDatabaseConnString = m_BioStarDatabaseConnString.Replace("@Password", "'" & Me.m_htSettings.Item("ConnStringPassword") & "'")
        End If

        If ht.Contains("port") Then
            m_sServerPort = ht("port")
        Else
            ' When no port is configured, the default is the standard HTTPS port.
            m_sServerPort = "443"
        End If

        If ht.Contains("subdomain") Then
            m_sSubDomain = ht("subdomain")
        Else
            m_sSubDomain = ""
        End If

        If ht.Contains("userid") Then
            m_sUserName = ht("userid")
        Else
            m_sUserName = "admin"
        End If

        If ht.Contains("password") Then
            m_sPassword = ht("password")
        Else
            m_sPassword = "admin123"
        End If

        If ht.Contains("dbserver") Then
            m_sDbserver = ht("dbserver")
        Else
            m_sDbserver = ""
        End If

        If ht.Contains("dbport") Then
            m_sDbport = ht("dbport")
        Else
            m_sDbport = "3312"
        End If

        If ht.Contains("dbuser") Then
            m_sDbuser = ht("dbuser")
        Else
            m_sDbuser = "admin123"
        End If

        If ht.Contains("dbname") Then
            m_sDbName = ht("dbname")
        Else
            m_sDbName = ""
        End If

        If ht.Contains("dbpassword") Then
            m_sDbpassword = ht("dbpassword")
        Else
            m_sDbpassword = ""
        End If

        If ht.Contains("use_cloud") Then
            ' Assigning the hashtable's Object value relies on implicit conversion, so a stored
            ' "True"/"False" string converts, but any other text throws InvalidCastException.
            m_bUseCloud = ht("use_cloud")
        Else
            m_bUseCloud = False
        End If

        If ht.Contains("verbose_api_data") Then
            m_bOverlyVerboseAPIData = ht("verbose_api_data")
        Else
            m_bOverlyVerboseAPIData = False
        End If

        If ht.Contains("download_pictures") Then
            m_bDownloadPictures = ht("download_pictures")
        Else
            m_bDownloadPictures = True
        End If

        If ht.Contains("download_fingerprints") Then
            m_bDownloadFingerprints = ht("download_fingerprints")
        Else
            ' When the key is absent, fingerprints default to on; the field initializer's False
            ' applies only until SetSettings runs.
            m_bDownloadFingerprints = True
        End If

        If ht.Contains("template_type") Then
            m_iTemplateType = ht("template_type")
        Else
            m_iTemplateType = -1
        End If

        If ht.Contains("ssl_cert") Then
            m_sSSLCertPath = ht("ssl_cert")
        Else
            m_sSSLCertPath = ""
        End If

        If ht.Contains("concurrent_threads") Then
            m_iConcurrentThreads = ht("concurrent_threads")
        Else
            m_iConcurrentThreads = 10
        End If

        If ht.Contains("xpe_api_instance") Then
            ' With no xpe_api_instance key, the shared client keeps whatever an earlier call
            ' assigned.
            m_cXPEClient = ht("xpe_api_instance")
        End If

    End Sub

    Public Overrides Function ShowSettingsForm() As DialogResult
        Dim frmBioStar As New frmBioStarDataManager
        ' Passes the global g_dbConn rather than the connection handed to SetSettings.
        Return frmBioStar.ShowSampleDataSetup(m_htSettings, g_dbConn)
    End Function


    'Update activities
    Public Overrides Function UpdateActivities(sender As Object) As Boolean

        ' Stays True unless the pull from the server runs and fails; the push step's outcome does
        ' not affect it.
        Dim bRet As Boolean = True

        Const FUNCTION_NAME As String = "Load3Events"

        RaiseLoggedEvent("Activity Update Begin:  " & Now.ToLongTimeString, LOG_TYPE.VERBOSE)

        ' The push to the server runs before the pull, within the same update cycle.
        If m_bActivitiesToDM = True Then
            'check and save xpe message into DB activity table
            SendXPressEntryActivitiesToDM(sender)
        End If

        If m_bActivitiesFromDM = True Then
            'to get User events for BioStar to our DB
            'Get the last activity from DM and pass it. 

            bRet = GetActivitiesFromDM(m_sLastDMActivity)


        End If
        RaiseLoggedEvent("Activity Update Finish:  " & Now.ToLongTimeString, LOG_TYPE.VERBOSE)

        Return bRet
    End Function

    Function GetActivitiesFromDM(ByVal sLastUpdate As String) As Boolean

        ' The function name doubles as the result variable; either the preload phase or the paging
        ' phase can set it to False.
        GetActivitiesFromDM = True
        Dim dbConn As DbConnection = Nothing
        Dim moreDataFlag As Boolean = True
        Dim result As DataTable = Nothing
        Dim badgeDataDict As New Hashtable
        Dim userDataDict As New Hashtable
        Dim dtReaders As New DataTable

        Try

            ' Opened only for the lookup preload and closed in Finally, so no database connection
            ' stays open while the slow API paging runs.
            dbConn = g_dbConn.CreateDbConnection("")
            dbConn.Open()


            'Preload all XPressEntry User and badges with external_id for lookup.
            Dim sSQL = "Select external_id, id, last_name, first_name FROM users WHERE external_id Is Not NULL "
            Dim UserTable = g_dbConn.GetDataTableBySQL(sSQL, dbConn, Nothing, "")
            If UserTable IsNot Nothing AndAlso UserTable.Rows.Count > 0 Then
                For Each row As DataRow In UserTable.Rows
                    Dim newXPERow As New UserData

                    newXPERow.id = NullToInteger(row("id"), -1)
                    newXPERow.first_name = NullToString(row("first_name"), "")

                    newXPERow.last_name = NullToString(row("last_name"), "")
                    newXPERow.external_id = NullToString(row("external_id"), "")
                    ' Keyed by the raw external_id value, so a duplicate external_id overwrites
                    ' the earlier entry. Unlike ProcessEvents, this query has no deleted_at
                    ' filter, so soft-deleted users still resolve.
                    userDataDict(row("external_id")) = newXPERow
                Next
            End If

            sSQL = "Select external_id, id, badge_no, user_id FROM badges WHERE external_id Is Not NULL "
            result = g_dbConn.GetDataTableBySQL(sSQL, dbConn, Nothing, "")
            If result IsNot Nothing AndAlso result.Rows.Count > 0 Then
                For Each row As DataRow In result.Rows
                    Dim newRow As New BadgeData

                    newRow.id = NullToInteger(row("id"), -1)
                    newRow.badge_no = NullToString(row("badge_no"), "")
                    newRow.external_id = NullToString(row("external_id"), "")
                    newRow.user_id = NullToInteger(row("user_id"), -1)
                    ' Keyed by external_id here; ProcessEvents builds the same dictionary keyed by
                    ' badge_no instead.
                    badgeDataDict(row("external_id")) = newRow
                Next
            End If

            ' The door/reader layout comes from the sSQLReadersXPE query; MapActivityData receives
            ' it together with both dictionaries.
            dtReaders = g_dbConn.GetDataTableBySQL(sSQLReadersXPE, dbConn, Nothing, "")


        Catch ex As Exception
            GetActivitiesFromDM = False
            RaiseLoggedEvent("Error In BioStar UpdateActivities:" & ex.Message, LOG_TYPE.ERROR)
        Finally
            If dbConn IsNot Nothing Then
                If dbConn.State <> ConnectionState.Closed Then
                    dbConn.Close()
                End If
                dbConn.Dispose()
                dbConn = Nothing
            End If
        End Try

        ' A failed preload stops the method before any API request is made.
        If GetActivitiesFromDM = False Then
            Exit Function
        End If

        Try

            ' Current time in UTC, formatted with two fractional digits and a literal Z.
            Dim dtFrom As String = Now.ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ss.ffZ")

            ' 24 hours before now, converted to UTC; the condition list holds this earlier bound
            ' first and the current time second.
            Dim dtTo As String = DateAdd(DateInterval.Hour, -24, Now).ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ss.ffZ")
            Dim conditions As New List(Of Object)
            conditions.Add(dtTo)
            conditions.Add(dtFrom)
            ' Event types to search for are every EventTypesAccessGranted member except the two
            ' removed on the next lines.
            Dim eventTypes = [Enum].GetValues(GetType(EventTypesAccessGranted)).Cast(Of EventTypesAccessGranted).ToList()
            eventTypes.Remove(EventTypesAccessGranted.UPDATE_SUCCESS)
            eventTypes.Remove(EventTypesAccessGranted.IDENTIFY_SUCCESS_FINGERPRINT)
            ' Each enum member is implicitly converted to its numeric string and parsed back,
            ' yielding the integer codes the search condition expects.
            Dim iCodes As List(Of Object) = eventTypes.ConvertAll(Of Object)(Function(i As String) Integer.Parse(i))

            Dim limit As Integer = PAGINATION_COUNT
            Dim offset As Integer = 0
            ' Paging ends when a page returns zero rows or the API returns nothing. Example: 1,230
            ' matching events are fetched at offsets 0, 500 and 1000, returning 500, 500 and 230
            ' rows; the request at offset 1230 comes back empty and stops the loop.
            While moreDataFlag
                Dim eventRequest = New QueryRequest() With {
                   .Query = New QueryData() With {
                       .limit = limit,
                       .offset = offset,
                       .conditions = New List(Of Condition)({
                           New Condition() With {
                               .column = "datetime",
                               .operatorCode = 3,
                               .values = conditions
                           },
                           New Condition() With {
                               .column = "event_type_id.code",
                               .operatorCode = 7,
                               .values = iCodes
                           }
                       }),
                       .orders = New List(Of Order)({
                           New Order() With {
                               .column = "datetime",
                               .descending = True
                           }
                       })
                   }
               }

                ' The request object is serialized with Newtonsoft.Json and sent to the
                ' events/search endpoint.
                Dim QString As String = JsonConvert.SerializeObject(eventRequest)

                Dim ResultObj As JObject = GetBioStarAPIEvents("events/search", QString)
                Dim DataSet As New List(Of BaseData)

                If ResultObj IsNot Nothing Then
                    GetActivitiesFromDM = True

                    ' Enumerate Event JSON
                    Dim data As List(Of JToken) = CType(ResultObj("EventCollection"), JObject).Children().ToList

                    For Each p As JProperty In data
                        p.CreateReader()
                        Select Case p.Name
                            Case "rows"
                                Dim DataObj As JToken() = p.[Value].ToArray()
                                If DataObj.Length > 0 Then
                                    ' Advances by the row count actually received, so a short
                                    ' final page still gives the correct next offset.
                                    offset += DataObj.Length

                                    For Each v As JObject In p.Values()
                                        If v IsNot Nothing Then
                                            ' Events that MapActivityData cannot map come back as
                                            ' Nothing and are dropped.
                                            Dim activity = MapActivityData(v, userDataDict, badgeDataDict, dtReaders)
                                            If activity IsNot Nothing Then
                                                DataSet.Add(activity)
                                            End If
                                        End If
                                    Next
                                Else
                                    moreDataFlag = False
                                End If
                                Exit Select
                            Case Else
                        End Select
                    Next


                    ' Each page is raised as its own batch, so a later failure does not undo pages
                    ' that were already raised.
                    If GetActivitiesFromDM = True AndAlso DataSet.Count > 0 AndAlso m_bActivitiesFromDM Then
                        RaiseActivitiesAdded(DataSet)
                        RaiseLoggedEvent("Activities Added", LOG_TYPE.VERBOSE)
                    End If

                    DataSet.Clear()
                Else
                    RaiseLoggedEvent("Error in get activities from BioStar : Empty Response from API", LOG_TYPE.ERROR)
                    moreDataFlag = False
                    ' A null response marks the whole pull as failed and ends paging, even after
                    ' earlier pages succeeded.
                    GetActivitiesFromDM = False
                End If
            End While
        Catch ex As Exception
            GetActivitiesFromDM = False
            RaiseLoggedEvent("Error in get activities from BioStar : " & ex.Message, LOG_TYPE.ERROR)
        End Try

    End Function


    ''' <summary>
    ''' Dispatches one event by its event_type_id code. Code 8704 refreshes a user into lstOut, and
    ''' code 4865 adds a deletion record to lstOut. Codes defined in either access enum go to
    ''' ProcessEvents, which sets bRet. Any other code is ignored and bRet is left unchanged.
    ''' </summary>
    Private Sub ProcessEventObj(eventObj As JObject, ByRef lstOut As List(Of BaseData), ByRef bRet As Boolean, ByRef sErr As String)

        Dim eventCode As Integer = NullToInteger(CType(eventObj!event_type_id, JObject)("code"), -1)

        If eventCode = 8704 Then
            ' A missing user id becomes -1 and fails the > 0 check, so no update is attempted.
            Dim userId As Integer = NullToInteger(eventObj!user_id("user_id"), -1)
            If userId > 0 Then
                SyncLock _lockObject
                    UpdateUser(lstOut, userId)
                End SyncLock
            End If
        ElseIf eventCode = 4865 Then
            Dim newUserDel As New UserData
            ' The deletion record carries only external_id and deleted_at, taken from the event's
            ' datetime in UTC.
            newUserDel.external_id = NullToInteger(eventObj!user_id("user_id"), -1)
            newUserDel.deleted_at = NullToDate(eventObj("datetime")).ToUniversalTime
            lstOut.Add(newUserDel)
        ElseIf (System.Enum.IsDefined(GetType(EventTypesAccessGranted), eventCode)) OrElse (System.Enum.IsDefined(GetType(EventTypesAccessDenied), eventCode)) Then
            ' It is access type event here, let's process them
            SyncLock _lockObject
                ' Holding the lock keeps the duplicate check and the raise inside ProcessEvents
                ' from interleaving with another thread handling the same event.
                bRet = ProcessEvents(eventObj, sErr)
            End SyncLock
        End If

    End Sub

    ''' <summary>
    ''' Handles one access event: it skips events already stored, rebuilds the user, badge and
    ''' reader lookups from the database, maps the event and raises it on the message queue. It
    ''' returns False only when an exception occurs.
    ''' </summary>
    Private Function ProcessEvents(ByVal biostarEventData As JObject, sErr As String) As Boolean
        ProcessEvents = True
        Dim activityDataSet As New List(Of BaseData)

        Dim dbConn As DbConnection = Nothing
        Try
            Dim dEventTime = NullToDate(biostarEventData!datetime)
            Dim iUserId = NullToInteger(biostarEventData!user_id("user_id"), -1)
            Dim iDeviceId = NullToInteger(biostarEventData!device_id("id"), -1)

            ' Use userID - eventTime - deviceID as external ID
            Dim externalId As String = iUserId & "_" & dEventTime.ToUniversalTime.Ticks & "_" & iDeviceId

            ' Duplicate check on the external id, for example user 42 at device 7 gives "42_<UTC
            ' ticks>_7". A missing user or device contributes -1. A matching non-deleted
            ' badge_activities row ends the method with True and nothing is raised.
            Dim sql = "SELECT * FROM badge_activities WHERE deleted_at IS NULL AND external_id = '" & externalId & "'"
            Dim dtExists = g_dbConn.GetDataTableBySQL(sql, dbConn, Nothing, "")
            If dtExists IsNot Nothing AndAlso dtExists.Rows.Count > 0 Then
                ' Record already exists, let's ignore this line
                ProcessEvents = True
                RaiseLoggedEvent("Biostar Event Already Existing in badge_activities:  ", LOG_TYPE.VERBOSE)
                Exit Function
            End If

            ' Lookups are rebuilt on every event and, unlike GetActivitiesFromDM, exclude
            ' soft-deleted users and badges.
            Dim userDataDict As New Hashtable
            sql = "Select external_id, id, last_name, first_name FROM users WHERE external_id Is Not NULL  AND deleted_at IS NULL"
            Dim UserTable = g_dbConn.GetDataTableBySQL(sql, dbConn, Nothing, "")
            If UserTable IsNot Nothing AndAlso UserTable.Rows.Count > 0 Then
                For Each row As DataRow In UserTable.Rows
                    Dim newUserRow As New UserData

                    newUserRow.id = NullToInteger(row("id"), -1)
                    newUserRow.first_name = NullToString(row("first_name"), "")
                    newUserRow.last_name = NullToString(row("last_name"), "")
                    newUserRow.external_id = NullToString(row("external_id"), "")
                    ' Keys pass through NullToString, so a null external_id would map to an
                    ' empty-string key.
                    userDataDict(NullToString(row("external_id"), "")) = newUserRow
                Next
            End If

            Dim badgeDataDict As New Hashtable
            sql = "Select external_id, id, badge_no , user_id FROM badges WHERE external_id Is Not NULL AND deleted_at IS NULL"
            Dim badgeTable = g_dbConn.GetDataTableBySQL(sql, dbConn, Nothing, "")
            If badgeTable IsNot Nothing AndAlso badgeTable.Rows.Count > 0 Then
                For Each row As DataRow In badgeTable.Rows
                    Dim newBadgeRow As New BadgeData

                    newBadgeRow.id = NullToInteger(row("id"), -1)
                    newBadgeRow.badge_no = NullToString(row("badge_no"), "")
                    newBadgeRow.external_id = NullToString(row("external_id"), "")
                    newBadgeRow.user_id = NullToInteger(row("user_id"), -1)
                    ' Badges are keyed by badge_no here, unlike the external_id key used in
                    ' GetActivitiesFromDM.
                    badgeDataDict(NullToString(row("badge_no"), "")) = newBadgeRow
                Next
            End If

            Dim dtReaders = g_dbConn.GetDataTableBySQL(sSQLReadersXPE, dbConn, Nothing, "")

            ' Process Access event
            Dim activity = MapActivityData(biostarEventData, userDataDict, badgeDataDict, dtReaders)
            If activity IsNot Nothing Then
                activityDataSet.Add(activity)
            End If

            If activityDataSet.Count > 0 Then
                ' Single events are raised through the message-queue event rather than
                ' RaiseActivitiesAdded, which the paged pull uses.
                Me.RaiseMessageQueueDataChanged(activityDataSet)
            End If

        Catch ex As Exception
            ' Any failure, including a lookup query, is logged and reported as False; nothing is
            ' raised for that event.
            ProcessEvents = False
            RaiseLoggedEvent("Error in OnChanged Event " & ex.Message, LOG_TYPE.ERROR)
        End Try

    End Function


End Class
