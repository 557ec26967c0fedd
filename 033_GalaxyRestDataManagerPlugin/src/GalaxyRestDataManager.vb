Imports System.Net
Imports System.Text
Imports DataManagerBase
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.modGeneral
Imports Ralvaria.Models
Imports Ralvaria.Utilities.Logging
Imports RestSharp
Imports RestSharp.Authenticators
Imports Newtonsoft.Json.Linq
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Public Class GalaxyRestDataManager
   Inherits cBaseDataManager

#Region "Member Variables"
   Private m_sFullImportName As String = "DEFAULT"
   Private m_sPartialImportName As String = ""
   Private m_sActivityImportName As String = ""
   ''' <summary>
   ''' Host and port for BuildBaseAPIRoute, which joins the scheme, this host, a colon and the port,
   ''' and the /api suffix. An empty port drops the colon and the port entirely.
   ''' </summary>
   Private m_sServerIP As String = "localhost"
   Private m_sServerPort As String = "8000"
   ''' <summary>
   ''' The credentials are used twice. BuildRestClient and PostGalaxyRestAPIData attach them as HTTP
   ''' basic authentication to requests, and GetStatus also sends them in the sign-on body.
   ''' </summary>
   Private m_sUserName As String = ""
   Private m_sPassword As String = ""
   ''' <summary>
   ''' When set, the GET and POST helpers also log each route, the GET query parameters and the full
   ''' response body with the elapsed time. POST routes and bodies are logged whether or not this is
   ''' set.
   ''' </summary>
   Private m_bOverlyVerboseAPIData As Boolean = False
   ''' <summary>
   ''' m_bUseSsl picks the https scheme in BuildBaseAPIRoute. m_bIgnoreSSLErrors is stored as the
   ''' negation of the validate_ssl setting. When it is set, BuildRestClient installs a certificate
   ''' callback that returns True for every certificate.
   ''' </summary>
   Private m_bUseSsl As Boolean = False
   Private m_bIgnoreSSLErrors As Boolean = False
   ''' <summary>
   ''' Controls the includePhoto flag in the person paging call. It also controls whether
   ''' MapPictureData runs and whether picture updates are raised for each page.
   ''' </summary>
   Private m_bDownloadPictures As Boolean = True

   Private m_bCreateDoors As Boolean = False 'If set to true will create doors and map the entry reader to the created door
   ''' <summary>
   ''' Gates UpdateCompanies in every sync path and gates the company lookup in MapUser. With it
   ''' off, htCompanies stays empty and users get no company_id from this class.
   ''' </summary>
   Private m_bPullCompanies As Boolean = False

   'User end dates
   Private m_bCompareUserEndDates As Boolean = False
   ''' <summary>
   ''' Read by MapBadgeData. When set, a card the server reports as Disabled is not marked BADGE
   ''' DISABLED; only the user's end-date text can invalidate it, and only when end-date comparison
   ''' is on.
   ''' </summary>
   Private m_bIgnoreBadgeInvalidation As Boolean = False

   ''' <summary>
   ''' Read by AddActivity after the activity post. A granted activity also posts an enabled status
   ''' for its card. A denied activity has its result replaced by
   ''' ACTIVITY_FAILED_FOR_DUPLICATE_DATA.
   ''' </summary>
   Private m_bUseEnableCardholderAPI As Boolean = False
   ''' <summary>
   ''' When end-date comparison is on, MapUser writes one of these texts into the user's
   ''' external_data_2. MapBadgeData then copies that text into the badge's invalid field, so the
   ''' text shown on the badge comes straight from these constants.
   ''' </summary>
   Private Const USER_INSURANCE_POLICY_DATE_NOT_SET As String = "USER END DATE NOT SET"
   Private Const USER_INSURANCE_POLICY_DATE_EXPIRED As String = "USER END DATE EXPIRED"
   ''' <summary>
   ''' Keys are source field names of the kind GetTableDataFields lists (Data1 to Data50, Item1 to
   ''' Item10, RecordType, BirthDate, Date1, Date2). Values name either a UserData field or a text
   ''' containing (UDF and a number, which is how parseUDFData reads them.
   ''' </summary>
   Private m_htUserCustomFields As New Hashtable() 'Field Keys mapped to U.D.F Number

   ''' <summary>
   ''' Page size for the person and activity paging calls, overridden by api_query_size. Each
   ''' returned page is raised as its own batch.
   ''' </summary>
   Private m_iPageSize As Integer = 500
   ''' <summary>
   ''' Milliseconds that performDelay sleeps before each GET and POST, overridden by api_delay. For
   ''' example, 20 person pages at the default 10 ms add 200 ms to the run.
   ''' </summary>
   Private m_iApiDelayInMilliSeconds As Integer = 10
   ''' <summary>
   ''' Filled by GetStatus from the sign-on response. m_sTokenGuid goes out as
   ''' parameters.userTokenGuid on every GET and as UserTokenGuid in the POST bodies. All three
   ''' fields keep their last values when a later sign-on fails.
   ''' </summary>
   Private m_iUserID As Integer = -1
   Private m_iCustomerID As Integer = -1
   Private m_sTokenGuid As String = ""

   'Partial user sync
   Private m_dtLastUserUpdatedTime As Date = Date.MinValue
   ''' <summary>
   ''' Returns one row per non-deleted door with the ids, names and external ids of its entry and
   ''' exit readers, plus both zone ids and zone names. The left joins keep a door whose reader is
   ''' missing, deleted or has no external_id, with null reader columns. MapActivityData searches
   ''' these rows by exitReader first and then by entryReader.
   ''' </summary>
   Private Const sSQLReadersXPE As String = "SELECT r_exit.external_id AS exitReader, r_exit.id AS exitReaderId,r_exit.name AS exitReaderName,
      r_entry.external_id AS entryReader,r_entry.id AS entryReaderId,r_entry.name AS entryReaderName,
      d.id AS doorId,d.zone_1_id,d.zone_2_id,(SELECT name FROM zones WHERE id = d.zone_1_id) AS zone_1_name,
     (SELECT name FROM zones WHERE id = d.zone_2_id) AS zone_2_name FROM doors d
     left JOIN readers r_entry ON r_entry.id = d.external_entry_reader_id and r_entry.external_id IS NOT null AND r_entry.deleted_at is NULL
     left JOIN readers r_exit ON d.external_exit_reader_id = r_exit.id and r_exit.external_id IS NOT NULL AND r_exit.deleted_at is NULL WHERE d.deleted_at is NULL"

   ''' <summary>
   ''' High-water mark for activity pulls, held in UTC. MapActivityData converts event times to UTC,
   ''' and GetActivitiesFromDM raises this mark to the newest event and persists it through
   ''' RaiseTableStateChangedFromDataManager. SetSettings restores it, or sets it ten years back
   ''' when no saved value exists.
   ''' </summary>
   Private m_lastActivityTimestamp As Date = Date.MinValue
   ''' <summary>
   ''' The zone the server reports its times in. It converts the server's local event and
   ''' last-access times to UTC, and converts the stored mark back to server time. It stays at this
   ''' machine's zone when timezoneinfo is absent or empty.
   ''' </summary>
   Private m_serverTimezoneInfo As TimeZoneInfo = TimeZoneInfo.Local
#End Region

   Public Overrides Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE
      Return modDataManagerEnums.DATAMANAGER_TYPE.GALAXY_REST
   End Function

   ''' <summary>
   ''' Takes each recognised key from the settings table after the base class has read its own.
   ''' Absent keys leave the defaults above, except last_activity_timestamp, whose absence resets
   ''' the mark. Values go through CBool, CInt and CDate, so a value of the wrong shape throws out
   ''' of this method.
   ''' </summary>
   Public Overrides Sub SetSettings(ht As System.Collections.Hashtable, dbConn As cDb)
      MyBase.SetSettings(ht, dbConn)
      If ht.Contains("server_ip") Then
         m_sServerIP = CStr(ht("server_ip"))
      End If
      If ht.Contains("server_port") Then
         m_sServerPort = CStr(ht("server_port"))
      End If
      If ht.Contains("user_name") Then
         m_sUserName = CStr(ht("user_name"))
      End If
      If ht.Contains("password") Then
         m_sPassword = CStr(ht("password"))
      End If
      If ht.Contains("verbose_api_data") Then
         m_bOverlyVerboseAPIData = CBool(ht("verbose_api_data"))
      End If
      If ht.Contains("use_ssl") Then
         m_bUseSsl = CBool(ht("use_ssl"))
      End If
      If ht.Contains("validate_ssl") Then
         ' The stored flag is the inverse of the setting: validate_ssl True gives
         ' m_bIgnoreSSLErrors False, and validate_ssl False turns certificate checking off.
         m_bIgnoreSSLErrors = CBool(Not ht("validate_ssl"))
      End If
      If ht.Contains("download_pictures") Then
         m_bDownloadPictures = CBool(ht("download_pictures"))
      End If
      If ht.Contains("create_doors") Then
         m_bCreateDoors = CBool(ht("create_doors"))
      End If
      If ht.Contains("pull_companies") Then
         m_bPullCompanies = CBool(ht("pull_companies"))
      End If

      If ht.Contains("api_query_size") Then
         m_iPageSize = CInt(ht("api_query_size"))
      End If
      If ht.ContainsKey("last_user_updated") Then
         m_dtLastUserUpdatedTime = CDate(ht("last_user_updated"))
      End If
      If ht.Contains("user_custom_fields") Then
         m_htUserCustomFields = CType(ht("user_custom_fields"), Hashtable)
      End If
      If ht.Contains("compare_user_end_dates") Then
         m_bCompareUserEndDates = CBool(ht("compare_user_end_dates"))
      End If
      If ht.Contains("ignore_badge_invalidation") Then
         m_bIgnoreBadgeInvalidation = CBool(ht("ignore_badge_invalidation"))
      End If
      If ht.Contains("use_enable_cardholder_api") Then
         m_bUseEnableCardholderAPI = CBool(ht("use_enable_cardholder_api"))
      End If
      If ht.Contains("api_delay") Then
         m_iApiDelayInMilliSeconds = CInt(ht("api_delay"))
      End If
      ' An unknown zone id makes FindSystemTimeZoneById throw out of SetSettings. An empty value
      ' keeps the machine's local zone.
      If ht.Contains("timezoneinfo") Then
         Dim timeZoneString As String = NullToString(ht("timezoneinfo"), "")
         If Not String.IsNullOrEmpty(timeZoneString) Then
            m_serverTimezoneInfo = TimeZoneInfo.FindSystemTimeZoneById(timeZoneString)
         End If
      End If

      ' Without a saved value, the mark starts ten years before the current time, so the first
      ' activity pull reaches back that far.
      If ht.Contains("last_activity_timestamp") Then
         m_lastActivityTimestamp = CDate(NullToString(ht("last_activity_timestamp"), ""))
      Else
         m_lastActivityTimestamp = DateAdd(DateInterval.Year, -10, Date.Now)
      End If
   End Sub

   ''' <summary>
   ''' Opens the setup form on the current settings table and the shared database connection, and
   ''' returns the form's dialog result.
   ''' </summary>
   Public Overrides Function ShowSettingsForm() As DialogResult
      Dim frmSettings As New frmGalaxyRestDataManager()
      Return frmSettings.ShowGalaxyRestDataSetup(m_htSettings, g_dbConn)
   End Function

   ''' <summary>
   ''' Pulls remote activity only when activity import is enabled. When it is off, the method
   ''' returns False without contacting the server.
   ''' </summary>
   Public Overrides Function UpdateActivities(sender As Object) As Boolean
      Dim bSuccess As Boolean = False
      If m_bActivitiesFromDM Then
         bSuccess = GetActivitiesFromDM(m_sLastDMActivity)
      End If
      Return bSuccess
   End Function

   ''' <summary>
   ''' Pages through card events newer than the stored mark, maps each event to a local activity and
   ''' raises one batch per page. Users, badges and door readers are read from the database once up
   ''' front, so MapActivityData can resolve ids without a query per event. Returns False when a
   ''' page call fails or anything throws. The mark is persisted only after a fully successful run
   ''' that saw a newer event.
   ''' </summary>
   Public Function GetActivitiesFromDM(sLastUpdate As String) As Boolean
      Dim bRead As Boolean = True
      Dim conn As Common.DbConnection = Nothing
      ' Paging ends once the running event count reaches the server's TotalItemCount. For example,
      ' 1200 events at page size 500 take pages 1, 2 and 3, with 500, 1000 and then 1200 pulled. A
      ' missing TotalItemCount becomes -1 and ends the loop after the current page.
      Dim iTotalApiCount As Integer = 1
      Dim iTotalPulledCount As Integer = 0
      Dim iCurrentPageNumber As Integer = 1
      Dim updateLastActivityTimeStamp As Boolean = False
      Try
         conn = g_dbConn.CreateDbConnection
         conn.Open()

         ' Keyed by the stored external_id, which MapActivityData matches as the prefix plus
         ' PersonId. The value carries only the id and the names, which is all an activity needs.
         Dim htUsers As New Hashtable
         Dim sSQLUser = "SELECT external_id, id, last_name, first_name FROM users WHERE external_id Is Not NULL "
         Dim dtUsers As DataTable = g_dbConn.GetDataTableBySQL(sSQLUser, conn)
         If Not dtUsers Is Nothing AndAlso dtUsers.Rows.Count > 0 Then
            For Each workrow As DataRow In dtUsers.Rows
               Dim oUserData As New UserData
               oUserData.id = CInt(workrow("id"))
               oUserData.first_name = workrow("first_name").ToString
               oUserData.last_name = workrow("last_name").ToString
               oUserData.external_id = workrow("external_id").ToString
               htUsers(workrow("external_id")) = oUserData
            Next
         End If

         ' Keyed the same way and matched against the prefix plus CardId:PersonId, the badge
         ' external_id form that MapBadgeData writes. Only id and badge_no are needed.
         Dim htBadges As New Hashtable
         Dim sSQLBadges = "Select external_id, id, badge_no FROM badges WHERE external_id Is Not NULL "
         Dim dtBadges As DataTable = g_dbConn.GetDataTableBySQL(sSQLBadges, conn)
         If Not dtBadges Is Nothing AndAlso dtBadges.Rows.Count > 0 Then
            For Each workrow As DataRow In dtBadges.Rows
               Dim oBadgeData As New BadgeData
               oBadgeData.id = CInt(workrow("id"))
               oBadgeData.badge_no = workrow("badge_no").ToString
               oBadgeData.external_id = workrow("external_id").ToString
               htBadges(workrow("external_id")) = oBadgeData
            Next
         End If

         Dim dtReaders As DataTable = g_dbConn.GetDataTableBySQL(sSQLReadersXPE, conn)

         ' The mark is treated as UTC and turned into server-local time without an offset, which
         ' is the form the server reports times in. For example, 14:30 UTC with a server zone five
         ' hours behind becomes 09:30:00 in startingDateTime.
         Dim dtFromDate As Date = TimeZoneInfo.ConvertTimeFromUtc(m_lastActivityTimestamp, m_serverTimezoneInfo)
         Dim sFromDate As String = dtFromDate.ToString("yyyy-MM-ddTHH:mm:ss")

         Do
            Dim apiParams As New Dictionary(Of String, Object)
            apiParams.Add("parameters.userTokenGuid", m_sTokenGuid)
            apiParams.Add("parameters.cardEventsOnly", True)
            apiParams.Add("parameters.pageSize", m_iPageSize)
            apiParams.Add("parameters.pageNumber", iCurrentPageNumber)
            apiParams.Add("parameters.startingDateTime", sFromDate)

            ' A Nothing result ends paging with bRead False. This run then does not persist the
            ' mark, even if earlier pages were already raised.
            Dim result As Object = GetGalaxyRestAPIData("/door/getactivitiespage", apiParams)
            Dim activities As New List(Of BaseData)
            If Not result Is Nothing Then
               ' TotalItemCount is read again on every page, so a total that grows during the run
               ' extends the loop.
               iTotalApiCount = NullToInteger(result("TotalItemCount"), -1)
               iCurrentPageNumber += 1
               If IsJsonContainsKey(result, "Events") Then
                  Dim jsonArray As JArray = CType(result("Events"), JArray)
                  ' The count includes events that MapActivityData drops. Paging therefore still
                  ' advances past pages whose events all fail to map.
                  iTotalPulledCount += result("Events").Count
                  For Each jobj As JObject In jsonArray
                     If Not jobj Is Nothing Then
                        Dim activityData As ActivityData = MapActivityData(jobj, htUsers, htBadges, dtReaders)
                        If Not activityData Is Nothing Then
                           activities.Add(activityData)
                           ' The round trip through ToString and CDate drops fractional seconds.
                           ' The saved mark therefore sits at the whole second of the newest
                           ' event, and the next pull starts from that second.
                           If activityData.timestamp > m_lastActivityTimestamp Then
                              m_lastActivityTimestamp = CDate(activityData.timestamp.ToString)
                              updateLastActivityTimeStamp = True
                           End If
                        End If
                     End If
                  Next
               End If

               If bRead Then
                  If activities.Count > 0 AndAlso m_bActivitiesFromDM Then
                     RaiseActivitiesAdded(activities)
                     RaiseLoggedEvent("Activities Added", LOG_TYPE.VERBOSE)
                  End If
               End If
               activities.Clear()
            Else
               bRead = False
               Exit Do
            End If
         Loop While iTotalPulledCount < iTotalApiCount

      Catch ex As Exception
         ' The in-memory mark keeps whatever value it reached before the exception. A later call
         ' on this instance starts from there, even though the mark was not persisted.
         bRead = False
         RaiseLoggedEvent("Error In Galaxy Rest UpdateActivities:" + ex.Message, LOG_TYPE.ERROR)
      Finally
         If Not conn Is Nothing Then
            If conn.State <> ConnectionState.Closed Then
               conn.Close()
               conn.Dispose()
            End If
            conn = Nothing
         End If
      End Try
      ' The mark is persisted only when some event was newer than it and no page failed or threw.
      If updateLastActivityTimeStamp Then
         If bRead Then
            RaiseTableStateChangedFromDataManager("last_activity_timestamp", m_lastActivityTimestamp)
         End If
      End If
      Return bRead
   End Function

   ''' <summary>
   ''' Translates a local activity into Galaxy ids (DoorId, PersonID, CardID) and posts it to
   ''' /door/ralvariaevent. Each lookup that is not exactly one row fails the activity. A Nothing
   ''' from the query helper is reported as a connection error.
   ''' </summary>
   Public Overrides Function AddActivity(obj As ActivityData, sender As Object, ByRef sErr As String, Optional conn As Common.DbConnection = Nothing, Optional trans As Common.DbTransaction = Nothing) As modXPEModelDataTypes.ACTIVITY_RESULT
      ' Starts as ACTIVITY_FAILED_FOR_DUPLICATE_DATA, which is what an alarm activity gets back;
      ' nothing is sent for it.
      Dim nReturnError As modXPEModelDataTypes.ACTIVITY_RESULT = modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_FAILED_FOR_DUPLICATE_DATA
      If TypeOf obj Is AlarmActivityData Then
         Return nReturnError
      End If
      'get all reader related information:
      RaiseLoggedEvent("Sending Activity", LOG_TYPE.VERBOSE)

      Dim objReaderId As String = CStr(obj.reader_id)
      Dim sSql As String = ""
      Dim strEventType As String = ""
      Try

         ' For badge activity the reader comes from the door, not from obj.reader_id. An activity
         ' ending in the door's zone_2 uses the entry reader, and any other uses the exit reader.
         ' For example, a door with zone_1 3 and zone_2 7 and an activity ending in zone 7 sends
         ' external_entry_reader_id. This mirrors MapActivityData, where the entry reader moves
         ' from zone_1 to zone_2.
         If TypeOf obj Is BadgeActivityData Then
            sSql = "SELECT * from doors where id=" & obj.door_id
            Dim doorRows = g_dbConn.GetDataRowsBySQL(sSql, conn, trans, sErr)
            If doorRows Is Nothing Then
               Return modXPEModelDataTypes.ACTIVITY_RESULT.DB_CONNECTION_ERROR
            End If
            If (doorRows.Count <> 1) Then
               sErr = "Activity invalid doors data."
               Return modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_FAILED_FOR_INVALID_DATA
            End If
            Dim row As DataRow = doorRows(0)
            If CInt(NullToInteger(row("zone_2_id"), -1)) = obj.zone_end_id Then
               objReaderId = row("external_entry_reader_id")
            Else
               objReaderId = row("external_exit_reader_id")
            End If
         ElseIf TypeOf obj Is MusterActivityData Then
            'muster activity replace reader id with muster reader id
            'erase reader id and replace with muster reader id
            objReaderId = g_dbConn.GetFieldFromID(obj.reader_id, "readers", "external_muster_reader_id", , conn, trans)
         End If
         'reader part
         Dim nReaderId As Integer = -1
         ' objReaderId is text here, so this comparison converts it to a number. Text that is not
         ' numeric throws and ends in the catch below with ACTIVITY_FAILED_FOR_DUPLICATE_DATA.
         If (objReaderId > 0) Then
            sSql = "SELECT * from readers where id = " & objReaderId & " and external_id is not null and external_id != ''"
            Dim readerRows = g_dbConn.GetDataRowsBySQL(sSql, conn, trans, sErr)
            If readerRows Is Nothing Then
               Return modXPEModelDataTypes.ACTIVITY_RESULT.DB_CONNECTION_ERROR
            End If
            If (readerRows.Count <> 1) Then
               sErr = "Activity invalid reader data"
               Return modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_FAILED_FOR_INVALID_DATA
            End If
            Dim row As DataRow = readerRows(0)
            ' The result of RemoveDMPrefix is assigned to an Integer. If it is not numeric, the
            ' conversion throws into the catch below.
            nReaderId = RemoveDMPrefix(NullToString(row("external_id"), ""))
         Else
            sErr = "Could not find reader id: " & objReaderId & ":" & sErr
            Return modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_FAILED_FOR_INVALID_DATA
         End If

         'user part
         Dim nUserId As Integer = -1
         ' A user id of zero or less fails here, before the event type is chosen.
         If (obj.user_id > 0) Then
            sSql = "SELECT * from users where id = " & obj.user_id
            Dim userRows = g_dbConn.GetDataRowsBySQL(sSql, conn, trans)
            If userRows Is Nothing Then
               Return modXPEModelDataTypes.ACTIVITY_RESULT.DB_CONNECTION_ERROR
            End If
            If (userRows.Count <> 1) Then
               sErr = "Activity invalid user data"
               Return modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_FAILED_FOR_INVALID_DATA
            End If
            Dim row As DataRow = userRows(0)
            If String.IsNullOrEmpty(row("external_id")) Then
               sErr = "User external id is empty : " & obj.user_id & ":" & sErr
               RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
               Return modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_FAILED_FOR_INVALID_DATA
            End If
            nUserId = RemoveDMPrefix(NullToString(row("external_id"), ""))
         Else
            sErr = "Could not find user id: " & obj.user_id & ":" & sErr
            Return modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_FAILED_FOR_INVALID_DATA
         End If

         'badge part
         Dim nCardId As Integer = -1
         ' The card id sent is the badge's external_data, which MapBadgeData fills with the server
         ' CardID. A muster activity without a badge falls back to the external_data of a badge
         ' found by user_id. Any other activity without a badge keeps -1 and fails just below.
         If (obj.badge_id > 0) Then
            sSql = "SELECT * from badges where id = " & obj.badge_id & " and external_data is not null and external_data != ''"
            Dim badgeRows = g_dbConn.GetDataRowsBySQL(sSql, conn, trans, sErr)
            If badgeRows Is Nothing Then
               Return modXPEModelDataTypes.ACTIVITY_RESULT.DB_CONNECTION_ERROR
            End If
            If (badgeRows.Count <> 1) Then
               sErr = "Activity invalid badge data"
               Return modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_FAILED_FOR_INVALID_DATA
            End If
            Dim row As DataRow = badgeRows(0)
            ' The text is converted to Integer on assignment, so external_data that is not numeric
            ' throws into the catch.
            nCardId = NullToString(row("external_data"), "")
         ElseIf TypeOf obj Is MusterActivityData Then
            nCardId = NullToString(g_dbConn.GetFieldFromField(obj.user_id, "badges", "external_data", "", conn, trans, "user_id", ""), "")
         End If


         If nCardId < 0 Then
            sErr = "Could not find badge id: " & obj.badge_id & ":" & sErr
            Return modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_FAILED_FOR_INVALID_DATA
         End If

         If nReaderId < 0 Then
            sErr = "Error on getting reader not find badge id: " & obj.badge_id & ":" & sErr
            Return modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_FAILED_FOR_INVALID_DATA
         End If

         ' The local activity id serves as the sequence number, so each local activity carries its
         ' own number to the server.
         Dim sequenceNumber As String = NullToString(obj.id, "")
         'sequence number
         Dim dtLocalActivityTime = Convert.ToDateTime(obj.timestamp.ToLocalTime())
         ' ToLocalTime uses this machine's zone, not the configured server zone, and the zzz
         ' pattern puts that machine offset into the sent text.
         Dim activityDateTime As String = dtLocalActivityTime.ToString("yyyy-MM-ddTHH:mm:sszzz") 'outX: "2016-06-20T15:30:00+04:00"
         ' A zone change with a denied entry and no user is reported as UnknownCard. Every other
         ' denial is AccessDenied and every grant is AccessGranted. For example, zones 3 to 7,
         ' denied, user 12 gives AccessDenied.
         If obj.zone_start_id <> obj.zone_end_id Then
            If obj.entry_granted Then
               strEventType = "AccessGranted"
            Else
               If obj.user_id < 1 Then
                  strEventType = "UnknownCard"
               Else
                  strEventType = "AccessDenied"
               End If
            End If
         Else
            If obj.entry_granted Then
               strEventType = "AccessGranted"
            Else
               strEventType = "AccessDenied"
            End If
         End If

         ' UnknownCard sends zero for both the person id and the card id.
         If strEventType = "UnknownCard" Then
            nUserId = 0
            nCardId = 0
            sErr = "Add Activity - Unknown Card:" & sErr
            RaiseLoggedEvent(sErr, LOG_TYPE.ACTIONS)
         End If

         RaiseLoggedEvent("Sending Galaxy Rest Activity. " & vbCrLf & vbCrLf & "ReaderId: " & nReaderId & vbCrLf & "PersonId: " & nUserId & vbCrLf & "CardId: " & nCardId & vbCrLf & "EventTypeCode: " & strEventType & vbCrLf & "SequenceNumber: " & sequenceNumber & vbCrLf & "ActivityDateTime: " & activityDateTime & vbCrLf, LOG_TYPE.ACTIONS)

         Dim postData As New GalaxyRestPostData() With {
                                 .ReaderId = nReaderId,
                                 .PersonId = nUserId,
                                 .CardId = nCardId,
                                 .EventTypeCode = strEventType,
                                 .SequenceNumber = sequenceNumber,
                                 .ActivityDateTime = activityDateTime,
                                 .UserTokenGuid = m_sTokenGuid
                                 }
         ' postActivityData returns the activity result; the cardholder step below can still
         ' replace it.
         nReturnError = postActivityData(postData, sErr)

         ' With the enable-cardholder option, a granted activity also posts DisabledStatus False
         ' for the card. The outcome of that call is only logged, and the activity result stays as
         ' posted. A denied activity gets ACTIVITY_FAILED_FOR_DUPLICATE_DATA whatever the post
         ' returned.
         If m_bUseEnableCardholderAPI Then
            If obj.entry_granted Then
               RaiseLoggedEvent("Sending Galaxy Rest Activity for Enable Cardholder. " & vbCrLf & vbCrLf & "CardId: " & nCardId & vbCrLf & "Disabled Status: False " & vbCrLf & "PersonId: " & nUserId & vbCrLf & "ActivityDateTime: " & activityDateTime & vbCrLf, LOG_TYPE.ACTIONS)
               Dim postDataCardStatus As New GalaxyRestPostCardStatus() With {
                      .CardId = nCardId,
                      .DisabledStatus = False,
                      .PersonId = nUserId,
                      .IncludeCards = True,
                      .IncludePhoto = False,
                      .ThumbnailWidth = 0,
                      .IncludeCardLoopDetails = True,
                      .IncludeNotes = True,
                      .UserTokenGuid = m_sTokenGuid
                  }
               Dim oObj As Object = updateUserCardStatus(postDataCardStatus, sErr)
               If Not oObj Is Nothing AndAlso TypeOf oObj Is JObject Then
                  Dim result As JObject = JObject.Parse(oObj.ToString())
                  RaiseLoggedEvent("User Card Status Updated", LOG_TYPE.ACTIONS)
               End If
            Else
               nReturnError = modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_FAILED_FOR_DUPLICATE_DATA 'Granted Deny for disabling 
            End If
         End If

      Catch ex As Exception
         ' Any exception, including a failed text-to-number conversion above, returns
         ' ACTIVITY_FAILED_FOR_DUPLICATE_DATA with the exception text in sErr.
         sErr = "Error on AddActivity " & GetExceptionText(ex)
         nReturnError = modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_FAILED_FOR_DUPLICATE_DATA
         RaiseLoggedEvent("Send Activity Failed " & vbCrLf & ex.ToString(), LOG_TYPE.ERROR)
      End Try
      RaiseLoggedEvent("Integrated Event Send Activity", LOG_TYPE.VERBOSE)
      Return nReturnError
   End Function

   ''' <summary>
   ''' Send Request to enable cardholder.
   ''' </summary>
   ''' <param name="apiPostPostCardStatus"></param>
   ''' <returns></returns>
   Private Function updateUserCardStatus(ByVal apiPostPostCardStatus As GalaxyRestPostCardStatus, ByRef sErr As String) As Object
      ' The response comes back unchanged from PostGalaxyRestAPIData. That is a JObject or JArray
      ' for a 200 with a body, a status code for 201, for 404 and for failures, and Nothing
      ' otherwise. AddActivity logs only the JObject case.
      Dim jsonString As String = Newtonsoft.Json.JsonConvert.SerializeObject(apiPostPostCardStatus)
      Return PostGalaxyRestAPIData("/person/setcarddisabledstatus", jsonString, sErr)
   End Function

   ''' <summary>
   ''' Process response data
   ''' 201 Activity Inserted
   ''' 404 Access Denied
   ''' 409 API maximum connection limit error
   ''' 500 Server Error
   ''' </summary>
   ''' <param name="apiPostData"></param>
   ''' <returns></returns>
   Private Function postActivityData(ByVal apiPostData As GalaxyRestPostData, ByRef sErr As String) As modXPEModelDataTypes.ACTIVITY_RESULT
      ' ACTIVITY_FAILED_FOR_DATA_ERROR is returned when the post yields Nothing, for example a 200
      ' with an empty body or another success status.
      Dim nReturnError As modXPEModelDataTypes.ACTIVITY_RESULT = modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_FAILED_FOR_DATA_ERROR
      Dim jsonString As String = Newtonsoft.Json.JsonConvert.SerializeObject(apiPostData)

      Dim jsonResponse As String = PostGalaxyRestAPIData("/door/ralvariaevent", jsonString, sErr)  'the jsonResponse is not json response.

      If jsonResponse Is Nothing Then
         Return nReturnError
      Else
         ' ProcessPostDataResponse writes the mapped result into nReturnError through its ByRef
         ' parameter and returns the status code it was given.
         Dim statusCode As HttpStatusCode = ProcessPostDataResponse(jsonResponse, nReturnError, sErr)
         ' A 401 triggers a new sign-on through GetStatus. If that succeeds, sErr is cleared, the
         ' same body is posted once more, and the retry's status maps into nReturnError in the
         ' same way. A 401 whose sign-on fails leaves the default result.
         If statusCode = HttpStatusCode.Unauthorized Then
            GetStatus(sErr)
            If GetStatus(sErr) Then
               sErr = ""
               jsonResponse = PostGalaxyRestAPIData("/door/ralvariaevent", jsonString, sErr)
               ProcessPostDataResponse(jsonResponse, nReturnError, sErr)
            End If
         End If
      End If
      Return nReturnError
   End Function

   ''' <summary>
   ''' sActivityResult is bound to an ACTIVITY_RESULT variable, so the numbers written here (0, 2, -1) become
   ''' that enum again on return. A 401 or any other code leaves the caller's value as it was. The
   ''' return is CInt of the text, so a non-numeric response throws here.
   ''' </summary>
   Private Function ProcessPostDataResponse(ByVal jsonResponse As String, ByRef sActivityResult As String, ByRef sErr As String) As HttpStatusCode
      If Not jsonResponse Is Nothing Then
         If CDbl(jsonResponse) = 201 Then
            'Activity Inserted
            RaiseLoggedEvent("Send Activity Success ", LOG_TYPE.ACTIONS)
            sActivityResult = 0 'OK
         ElseIf CDbl(jsonResponse) = 404 Then
            'Access Denied
            RaiseLoggedEvent("Send Activity Failed - Validation Error ", LOG_TYPE.ERROR)
            sActivityResult = 2 ''ACTIVITY_FAILED_FOR_DUPLICATE_DATA
         ElseIf CDbl(jsonResponse) = 409 Then
            'API maximum connection limit error
            RaiseLoggedEvent("Send Activity Failed - API Max Limit Error ", LOG_TYPE.ERROR)
            sActivityResult = -1  'ACTIVITY_FAILED_FOR_DATA_ERROR
         ElseIf CDbl(jsonResponse) = 500 Then
            'Internal Server Error 
            RaiseLoggedEvent("Send Activity Failed - " & sErr, LOG_TYPE.ERROR)
            ' sErr here holds the Message field that PostGalaxyRestAPIData read from the 500 body.
            ' A server message containing Duplicate event maps to
            ' ACTIVITY_FAILED_FOR_DUPLICATE_DATA, and any other 500 maps to a data error.
            If Not String.IsNullOrEmpty(sErr) AndAlso sErr.Contains("Duplicate event") Then
               sActivityResult = 2 ''ACTIVITY_FAILED_FOR_DUPLICATE_DATA
            Else
               sActivityResult = -1  'ACTIVITY_FAILED_FOR_DATA_ERROR
            End If
         ElseIf CDbl(jsonResponse) = 401 Then
            'Unauthorized
            RaiseLoggedEvent("Send Activity Failed - Unauthorized ", LOG_TYPE.ERROR)
         End If

      End If
      Return CInt(jsonResponse)
   End Function

   ''' <summary>
   ''' Runs only when occupancy pulling is on. Unlike UpdateActivities, it returns True when the
   ''' feature is off, so a disabled pull is reported as success.
   ''' </summary>
   Public Overrides Function UpdateOccupancy(sender As Object) As Boolean
      RaiseLoggedEvent("Occupancy Update Begin:  " & Now.ToLongTimeString(), LOG_TYPE.VERBOSE)
      Dim bUsersOccupancy As Boolean = True
      If m_bPullOccupancy Then
         bUsersOccupancy = UpdateUsersOccupancy()
         If bUsersOccupancy Then
            RaiseLoggedEvent("Successfully Updated XPE Occupancy: " & Now.ToLongTimeString(), LOG_TYPE.VERBOSE)
         Else
            RaiseLoggedEvent("Failed to Update XPE Occupancy: " & Now.ToLongTimeString(), LOG_TYPE.ERROR)
         End If
      End If
      RaiseLoggedEvent("Occupancy Update Finish:  " & Now.ToLongTimeString(), LOG_TYPE.VERBOSE)
      Return bUsersOccupancy
   End Function

   ''' <summary>
   ''' Read the mapped areas and their loop clusters from the zones table
   ''' Call Galaxy area/getoccupancy API for each area and parse 
   ''' </summary>
   ''' <returns></returns>
   Private Function UpdateUsersOccupancy() As Boolean
      Dim bUsersOccupancy As Boolean = True
      Dim htReaders As New Hashtable
      Dim htZone As New Hashtable
      Dim conn As Common.DbConnection = Nothing
      Try
         conn = g_dbConn.CreateDbConnection
         conn.Open()
         ' Readers and zones are keyed by prefixed external id and give local ids for
         ' MapUserLastZone. The connection serves only these reads and the zone query below.
         htReaders = GetTableMappingsIntoHashTable("readers", , , conn)
         htZone = GetTableMappingsIntoHashTable("zones", , , conn)

         ' Only zones that carry both the area number in external_data and the cluster id in
         ' external_data_2, as MapZoneData writes them, can be queried. Other zones are skipped.
         Dim sqlGetLoopInfo As String = "SELECT external_data, external_data_2 FROM zones WHERE external_id IS NOT NULL AND external_id <> ''
                                 AND external_data IS NOT NULL AND external_data <> '' AND external_data_2 IS NOT NULL AND external_data_2 <> ''"

         Dim dtLoopInfos As DataTable = g_dbConn.GetDataTableBySQL(sqlGetLoopInfo, conn)
         If Not dtLoopInfos Is Nothing AndAlso dtLoopInfos.Rows.Count > 0 Then
            For Each row As DataRow In dtLoopInfos.Rows
               Dim listOccupancies As New List(Of BaseData)
               Dim areaNumber As String = row("external_data").ToString
               Dim loopClusterID As String = row("external_data_2").ToString
               Dim areaOccupancyApiData As New Dictionary(Of String, Object) From {
                  {"parameters.userTokenGuid", m_sTokenGuid},
                  {"parameters.loopClusterId", loopClusterID},
                  {"parameters.areaNumber", areaNumber}
               }

               ' One call per zone. A failed call marks the whole update False, but the remaining
               ' zones are still queried and raised.
               Dim areaOccupancyJArray As JArray = GetGalaxyRestAPIData("/area/getoccupancy", areaOccupancyApiData)
               If Not areaOccupancyJArray Is Nothing Then
                  For Each areaOccupancyJobj As JObject In areaOccupancyJArray
                     'Parse area/getoccupancy response json.
                     Dim apiClusterId As String = CType(areaOccupancyJobj("LoopClusterID"), String)
                     Dim apiAreaNumber As String = CType(areaOccupancyJobj("AreaNumber"), String)
                     Dim peopleJArray As JArray = CType(areaOccupancyJobj("People"), JArray)
                     ' An entry without a People array ends the whole update in the catch, because
                     ' For Each over Nothing throws.
                     For Each personJobj As JObject In peopleJArray
                        If Not personJobj Is Nothing Then
                           Dim userLastZoneData As UserLastZoneData = MapUserLastZone(apiClusterId, apiAreaNumber, personJobj, htReaders, htZone)

                           If Not userLastZoneData Is Nothing Then
                              listOccupancies.Add(userLastZoneData)
                           End If
                        End If
                     Next
                  Next
                  If listOccupancies.Count > 0 Then
                     ' Each zone's people go out as a separate batch right after that zone's call.
                     RaiseUsersLastZoneUpdated(listOccupancies, False)
                  End If
                  listOccupancies.Clear()
               Else
                  bUsersOccupancy = False
               End If
            Next
         End If
      Catch ex As Exception
         bUsersOccupancy = False
         RaiseLoggedEvent("Error on Updating Users Occupancy:  " & ex.Message, LOG_TYPE.ERROR)
      Finally
         If Not conn Is Nothing Then
            If conn.State <> ConnectionState.Closed Then
               conn.Close()
               conn.Dispose()
            End If
            conn = Nothing
         End If
      End Try
      Return bUsersOccupancy
   End Function

   ''' <summary>
   ''' Same chain as UpdateTables without users and group links. It signs on and fetches clusters,
   ''' then runs companies (optional), badge types, groups, zones, readers and doors, schedules,
   ''' intervals and holidays, each only if the previous step succeeded.
   ''' </summary>
   Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
      RaiseLoggedEvent("Partial Table Update Begin:  " & Now.ToLongTimeString(), LOG_TYPE.VERBOSE)
      Dim sErr As String = ""

      ' A failed sign-on leaves bSuccess False and skips every step below. getAllClusters still
      ' calls the server, using the token from the last successful sign-on.
      Dim bSuccess As Boolean = GetStatus(sErr)
      ' getAllClusters gives Nothing on failure. The cluster steps then fail before any removal.
      Dim htAllClusters As New Hashtable()
      htAllClusters = getAllClusters()

      If m_bPullCompanies Then
         If bSuccess Then
            bSuccess = UpdateCompanies()
         End If
      End If

      If bSuccess Then
         bSuccess = UpdateBadgeTypes()
      End If

      If bSuccess Then
         bSuccess = UpdateGroups(htAllClusters)
      End If

      If bSuccess Then
         bSuccess = UpdateZones(htAllClusters)
      End If

      If bSuccess Then
         bSuccess = UpdateReadersAndDoors()
      End If

      If bSuccess Then
         bSuccess = UpdateTimeZones(htAllClusters)
      End If

      If bSuccess Then
         bSuccess = UpdateTimeZonesIntervals(htAllClusters)
      End If

      If bSuccess Then
         bSuccess = UpdateHolidays(htAllClusters)
      End If

      RaiseLoggedEvent("Partial Table Update Finish:  " & Now.ToLongTimeString(), LOG_TYPE.VERBOSE)
      Return bSuccess
   End Function
   ''' <summary>
   ''' UpdateTables
   ''' </summary>
   ''' <param name="sender"></param>
   ''' <returns></returns>
   Public Overrides Function UpdateTables(sender As Object) As Boolean
      RaiseLoggedEvent("Full Table Update Begin:  " & Now.ToLongTimeString(), LOG_TYPE.VERBOSE)

      Dim sErr As String = ""
      ' Order matters. Users look up badge types, groups and companies, and the final group-link
      ' step looks up groups, readers, schedules and zones; these are tables that earlier steps
      ' raise updates for. The first failing step stops the chain, and its result is returned.
      Dim bSuccess As Boolean = GetStatus(sErr)

      Dim lGroupData As List(Of BaseData) = New List(Of BaseData)
      Dim htAllClusters As New Hashtable()
      htAllClusters = getAllClusters()

      If m_bPullCompanies Then
         If bSuccess Then
            bSuccess = UpdateCompanies()
         End If
      End If

      If bSuccess Then
         bSuccess = UpdateBadgeTypes()
      End If

      If bSuccess Then
         bSuccess = UpdateGroups(htAllClusters)
      End If

      If bSuccess Then
         bSuccess = UpdateZones(htAllClusters)
      End If

      If bSuccess Then
         bSuccess = UpdateReadersAndDoors()
      End If

      If bSuccess Then
         bSuccess = UpdateTimeZones(htAllClusters)
      End If

      If bSuccess Then
         bSuccess = UpdateTimeZonesIntervals(htAllClusters)
      End If

      If bSuccess Then
         bSuccess = UpdateHolidays(htAllClusters)
      End If

      If bSuccess Then
         bSuccess = UpdateUsersBadgesAndPictures()
      End If

      If bSuccess Then
         bSuccess = UpdateGroupReadersZonesTimeZones(htAllClusters)
      End If

      RaiseLoggedEvent("Full Table Update Finish:  " & Now.ToLongTimeString(), LOG_TYPE.VERBOSE)
      Return bSuccess

   End Function

   ''' <summary>
   ''' Signs on, then refreshes one list. Cluster-based cases fetch the cluster map first.
   ''' ACTIVITIES still depends on activity import being enabled, and GROUPS_USERS runs the same
   ''' group-reader and group-zone step as GROUPS_READERS. A list not handled here returns False
   ''' with a message in sErr.
   ''' </summary>
   Public Overrides Function UpdateSingleTable(sender As Object, listName As modDataManagerEnums.LISTS, bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean
      RaiseLoggedEvent("Single Table Update Begin:  " & Now.ToLongTimeString(), LOG_TYPE.VERBOSE)
      Dim bSuccess As Boolean = GetStatus(sErr)
      If bSuccess Then
         bSuccess = False
         Select Case listName
            Case modDataManagerEnums.LISTS.COMPANIES
               If m_bPullCompanies Then
                  bSuccess = UpdateCompanies()
               Else
                  RaiseLoggedEvent("Pulling companies is disabled", LOG_TYPE.VERBOSE)
               End If
            Case modDataManagerEnums.LISTS.ACTIVITIES
               bSuccess = UpdateActivities(sender)
            Case modDataManagerEnums.LISTS.BADGE_TYPES
               bSuccess = UpdateBadgeTypes()
            Case modDataManagerEnums.LISTS.GROUPS
               Dim htAllClusters As New Hashtable()
               htAllClusters = getAllClusters()
               bSuccess = UpdateGroups(htAllClusters)
            Case modDataManagerEnums.LISTS.READERS
               bSuccess = UpdateReadersAndDoors()
            Case modDataManagerEnums.LISTS.ZONES
               Dim htAllClusters As New Hashtable()
               htAllClusters = getAllClusters()
               bSuccess = UpdateZones(htAllClusters)
            Case modDataManagerEnums.LISTS.USERS
               bSuccess = UpdateUsersBadgesAndPictures()
            Case modDataManagerEnums.LISTS.GROUPS_READERS
               Dim htAllClusters As New Hashtable()
               htAllClusters = getAllClusters()
               bSuccess = UpdateGroupReadersZonesTimeZones(htAllClusters)
            Case modDataManagerEnums.LISTS.GROUPS_USERS
               Dim htAllClusters As New Hashtable()
               htAllClusters = getAllClusters()
               bSuccess = UpdateGroupReadersZonesTimeZones(htAllClusters)
            Case modDataManagerEnums.LISTS.TIMEZONES
               Dim htAllClusters As New Hashtable()
               htAllClusters = getAllClusters()
               bSuccess = UpdateTimeZones(htAllClusters)
            Case modDataManagerEnums.LISTS.TIMEZONE_INTERVALS
               Dim htAllClusters As New Hashtable()
               htAllClusters = getAllClusters()
               bSuccess = UpdateTimeZonesIntervals(htAllClusters)
            Case modDataManagerEnums.LISTS.HOLIDAYS
               Dim htAllClusters As New Hashtable()
               htAllClusters = getAllClusters()
               bSuccess = UpdateHolidays(htAllClusters)
            Case Else
               bSuccess = False
               sErr = "Single Table Update not supported for " & listName.ToString
         End Select
      End If

      RaiseLoggedEvent("Single Table Update Finish:  " & Now.ToLongTimeString(), LOG_TYPE.VERBOSE)
      Return bSuccess
   End Function

   ''' <summary>
   ''' Signs on with the configured credentials. Success needs a JObject holding UserID, CustomerID
   ''' and TokenGuid, which replace the stored values. Any other result (Nothing, a status code, or
   ''' an object missing a key) returns False and keeps the previous token, with sErr holding
   ''' whatever PostGalaxyRestAPIData set.
   ''' </summary>
   Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
      Dim bSuccess As Boolean = False
      Try
         Dim loginJsonData As String = Newtonsoft.Json.JsonConvert.SerializeObject(New GalaxyRestPostDataLogin() With {.UserName = m_sUserName, .Password = m_sPassword})
         Dim result As Object = PostGalaxyRestAPIData("/user/signon", loginJsonData, sErr)

         If Not result Is Nothing Then
            If TypeOf result Is Integer Then
               RaiseLoggedEvent("GetStatus JSON Response .", LOG_TYPE.ACTIONS)
               bSuccess = False
            ElseIf TypeOf result Is JObject Then
               Dim jsonResult As JObject = CType(result, JObject)
               If Not jsonResult Is Nothing Then
                  If jsonResult.ContainsKey("UserID") AndAlso jsonResult.ContainsKey("CustomerID") AndAlso jsonResult.ContainsKey("TokenGuid") Then
                     bSuccess = True
                     m_iUserID = jsonResult("UserID")
                     m_iCustomerID = jsonResult("CustomerID")
                     m_sTokenGuid = jsonResult("TokenGuid")
                  Else
                     RaiseLoggedEvent("Missing keys in GetStatus JSON response.", LOG_TYPE.ERROR)
                     bSuccess = False
                  End If
               End If
            Else
               RaiseLoggedEvent("GetStatus JSON Response is of an unexpected type.", LOG_TYPE.ERROR)
               bSuccess = False
            End If
         End If

      Catch ex As Exception
         bSuccess = False
         RaiseLoggedEvent("Error on Login:  " & ex.Message, LOG_TYPE.ERROR)
      End Try
      Return bSuccess
   End Function

#Region "Private functions"
   ''' <summary>
   ''' Pattern shared by the list steps below. The full remote list is collected first. Only when
   ''' that fetch succeeded are removals raised for what GetDeletedRecords returns for the table
   ''' against the list, followed by the updates. A failed or throwing fetch returns False before
   ''' either event, so no removal is raised from a partial list.
   ''' </summary>
   Private Function UpdateCompanies() As Boolean
      Dim bSuccess As Boolean = False
      Dim companyDataList As List(Of BaseData) = New List(Of BaseData)

      Dim apiParams As New Dictionary(Of String, Object)
      apiParams.Add("parameters.userTokenGuid", m_sTokenGuid)
      apiParams.Add("parameters.includeBlankEntryy", False)

      Try
         Dim jsonArray As JArray = CType(GetGalaxyRestAPIData("/customer/getlist", apiParams), JArray)
         If Not jsonArray Is Nothing Then
            For Each jobj As JObject In jsonArray
               Dim companyData As BaseData = MapCompany(jobj)
               If Not companyData Is Nothing Then
                  companyDataList.Add(companyData)
               End If
            Next
            bSuccess = True
         End If
      Catch ex As Exception
         bSuccess = False
         RaiseLoggedEvent("Failed to get companies " + ex.Message, LOG_TYPE.ERROR)
      End Try
      If bSuccess Then
         Dim companiesDeleted As List(Of BaseData) = GetDeletedRecords("companies", companyDataList)
         If Not companiesDeleted Is Nothing AndAlso companiesDeleted.Count > 0 Then
            RaiseCompaniesRemoved(companiesDeleted)
         End If
         If companyDataList.Count > 0 Then
            RaiseCompaniesUpdated(companyDataList)
         End If
      End If
      Return bSuccess
   End Function
   ''' <summary>
   ''' Badge types carry UseFullCardCode as external_data 1 or 0. MapBadgeData reads that flag back
   ''' from the badge_types table to choose how the badge number is built.
   ''' </summary>
   Private Function UpdateBadgeTypes() As Boolean
      Dim bSuccess As Boolean = False
      Dim badgeTypeDataList As List(Of BaseData) = New List(Of BaseData)

      Dim apiParams As New Dictionary(Of String, Object)
      apiParams.Add("parameters.userTokenGuid", m_sTokenGuid)
      apiParams.Add("includeDisabledCardFormats", True)
      apiParams.Add("includeDetails", True)

      Try
         Dim jsonArray As JArray = CType(GetGalaxyRestAPIData("/person/carddataformatlist", apiParams), JArray)
         If Not jsonArray Is Nothing Then
            For Each jobj As JObject In jsonArray
               Dim badgeTypeData As BadgeTypeData = MapBadgeTypeData(jobj)
               If Not badgeTypeData Is Nothing Then
                  badgeTypeDataList.Add(badgeTypeData)
               End If
            Next
            bSuccess = True
         End If
      Catch ex As Exception
         bSuccess = False
         RaiseLoggedEvent("Failed to get Badge Types " + ex.Message, LOG_TYPE.ERROR)
      End Try
      If bSuccess Then
         Dim badgeTypesDeleted As List(Of BaseData) = GetDeletedRecords("badge_types", badgeTypeDataList)
         If badgeTypesDeleted.Count > 0 Then
            RaiseBadgeTypesRemoved(badgeTypesDeleted)
         End If
         If badgeTypeDataList.Count > 0 Then
            RaiseBadgeTypesUpdated(badgeTypeDataList)
         End If
      End If
      Return bSuccess
   End Function
   ''' <summary>
   ''' Zones are fetched per cluster, and the cluster name (the hashtable key) prefixes each zone
   ''' name. A Nothing cluster map returns False. An empty map counts as success, and its empty list
   ''' still goes to GetDeletedRecords.
   ''' </summary>
   Private Function UpdateZones(clusters As Hashtable) As Boolean
      Dim bSuccess As Boolean = False
      Dim zoneDataList As List(Of BaseData) = New List(Of BaseData)

      Try
         If Not clusters Is Nothing Then
            If clusters.Count > 0 Then
               For Each oId As Object In clusters.Keys
                  Dim clusterId As String = CStr(clusters(oId))
                  Dim apiParams As New Dictionary(Of String, Object)
                  apiParams.Add("parameters.userTokenGuid", m_sTokenGuid)
                  apiParams.Add("parameters.loopClusterId", clusterId)
                  ' A cluster whose call returns Nothing fails the step before any removal.
                  Dim jsonArray As JArray = CType(GetGalaxyRestAPIData("/area/getlist", apiParams), JArray)
                  If Not jsonArray Is Nothing Then
                     For Each jobj As JObject In jsonArray
                        Dim zoneData As ZoneData = MapZoneData(jobj, CStr(oId))
                        If Not zoneData Is Nothing Then
                           zoneDataList.Add(zoneData)
                        End If
                     Next
                  Else
                     Return False
                  End If
               Next
            End If
            bSuccess = True
         End If
      Catch ex As Exception
         bSuccess = False
         RaiseLoggedEvent("Failed to get Zones " + ex.Message, LOG_TYPE.ERROR)
      End Try
      If bSuccess Then
         Dim zonesDeleted As List(Of BaseData) = GetDeletedRecords("zones", zoneDataList)
         If zonesDeleted.Count > 0 Then
            RaiseZonesRemoved(zonesDeleted)
         End If
         If zoneDataList.Count > 0 Then
            RaiseZonesUpdated(zoneDataList)
         End If
      End If
      Return bSuccess
   End Function

   ''' <summary>
   ''' Groups per cluster, including unlimited-access and no-access groups, with external_id built
   ''' from the cluster id and the group number. A failed call returns Nothing, the loop over it
   ''' throws, and the step ends in the catch with no removals.
   ''' </summary>
   Private Function UpdateGroups(clusters As Hashtable) As Boolean
      Dim bSuccess As Boolean = False
      Dim groupDataList As List(Of BaseData) = New List(Of BaseData)

      Try
         If Not clusters Is Nothing Then
            If clusters.Count > 0 Then
               For Each oId As Object In clusters.Keys
                  Dim clusterId As String = CStr(clusters(oId))
                  Dim apiParams As New Dictionary(Of String, Object)
                  apiParams.Add("parameters.userTokenGuid", m_sTokenGuid)
                  apiParams.Add("parameters.loopClusterId", clusterId)
                  apiParams.Add("parameters.includeUnlimitedAccess", True)
                  apiParams.Add("parameters.includeNoAccess", True)

                  Dim jsonArray As JArray = CType(GetGalaxyRestAPIData("/accessgroup/get", apiParams), JArray)

                  For Each jobj As JObject In jsonArray
                     Dim groupData As GroupData = MapGroupData(jobj, clusterId, CStr(oId))
                     If Not groupData Is Nothing Then
                        groupDataList.Add(groupData)
                     End If
                  Next
               Next
            End If
            bSuccess = True
         End If
      Catch ex As Exception
         bSuccess = False
         RaiseLoggedEvent("Failed to get Groups " + ex.Message, LOG_TYPE.ERROR)
      End Try
      If bSuccess Then
         Dim groupsDeleted As List(Of BaseData) = GetDeletedRecords("groups", groupDataList)
         If groupsDeleted.Count > 0 Then
            RaiseGroupsRemoved(groupsDeleted)
         End If
         If groupDataList.Count > 0 Then
            RaiseGroupsUpdated(groupDataList)
         End If
      End If
      Return bSuccess
   End Function

   ''' <summary>
   ''' A single call returns every door in every cluster. Each door becomes a reader keyed by
   ''' DoorId. With door creation on, each door also becomes a door record keyed by cluster and door
   ''' id, and a dependency ties the reader to that door record through the external_entry_reader_id
   ''' column.
   ''' </summary>
   Private Function UpdateReadersAndDoors() As Boolean
      Dim bSuccess As Boolean = False
      Dim readerDataList As List(Of BaseData) = New List(Of BaseData)
      Dim doorDataList As List(Of BaseData) = New List(Of BaseData)

      Try
         Dim apiParams As New Dictionary(Of String, Object)
         apiParams.Add("parameters.userTokenGuid", m_sTokenGuid)
         apiParams.Add("parameters.requestDoorsBy", "AllDoorsAllClusters")
         apiParams.Add("parameters.readerFunctionCode", "All")
         apiParams.Add("parameters.recentActivityCount", 0)

         Dim jsonArray As JArray = CType(GetGalaxyRestAPIData("/door/getdoorlistbasic", apiParams), JArray)
         If Not jsonArray Is Nothing Then
            For Each jobj As JObject In jsonArray
               Dim readerData As ReaderData = MapReader(jobj)
               If Not readerData Is Nothing Then
                  readerDataList.Add(readerData)
               End If
               If m_bCreateDoors Then
                  Dim doorData As DoorData = MapDoors(jobj)
                  If Not doorData Is Nothing Then
                     doorDataList.Add(doorData)
                  End If
                  readerData.lstDependencies.Add(New BaseDataDependency("external_entry_reader_id", doorData, ""))
               End If
            Next
            bSuccess = True
         End If
      Catch ex As Exception
         bSuccess = False
         If m_bCreateDoors Then
            RaiseLoggedEvent("Failed to Get Reader/Door Data " + ex.Message, LOG_TYPE.ERROR)
         Else
            RaiseLoggedEvent("Failed to Get Reader Data " + ex.Message, LOG_TYPE.ERROR)
         End If
      End Try
      If bSuccess Then
         Dim readersDeleted As List(Of BaseData) = GetDeletedRecords("readers", readerDataList)
         If readersDeleted.Count > 0 Then
            RaiseReadersRemoved(readersDeleted)
         End If
         If readerDataList.Count > 0 Then
            RaiseReadersUpdated(readerDataList)
         End If

         ' Doors are removed and updated only when door creation is on. The update passes the zone
         ' and exit-reader column names along with the list.
         If m_bCreateDoors Then
            Dim doorsDeleted As List(Of BaseData) = GetDeletedRecords("doors", doorDataList)
            If doorsDeleted.Count > 0 Then
               RaiseDoorsRemoved(doorsDeleted)
            End If
            If m_bCreateDoors AndAlso doorDataList.Count > 0 Then
               RaiseDoorsUpdated(doorDataList, New List(Of String) From {"zone_1_id", "zone_2_id", "external_exit_reader_id"})
            End If
         End If
      End If
      Return bSuccess
   End Function

   ''' <summary>
   ''' Schedules per cluster, fetched without interval details. external_id is the cluster id and
   ''' the ScheduleNumber, the same key the group-link mappers build to find a schedule.
   ''' </summary>
   Private Function UpdateTimeZones(clusters As Hashtable) As Boolean
      Dim bSuccess As Boolean = False
      Dim timezoneDataList As List(Of BaseData) = New List(Of BaseData)

      Try
         If Not clusters Is Nothing Then
            If clusters.Count > 0 Then
               For Each oId As Object In clusters.Keys
                  Dim clusterId As String = CStr(clusters(oId))
                  Dim apiParams As New Dictionary(Of String, Object)
                  apiParams.Add("parameters.userTokenGuid", m_sTokenGuid)
                  apiParams.Add("parameters.loopClusterId", clusterId)
                  apiParams.Add("includeDetails", False)
                  apiParams.Add("includeNeverDays", True)
                  Dim jsonArray As JArray = CType(GetGalaxyRestAPIData("/schedules/listwithdetails", apiParams), JArray)
                  If Not jsonArray Is Nothing Then
                     For Each jobj As JObject In jsonArray
                        Dim timezoneData As TimezoneData = MapTimeZoneData(jobj)
                        If Not timezoneData Is Nothing Then
                           timezoneDataList.Add(timezoneData)
                        End If
                     Next
                  Else
                     Return False
                  End If
               Next
            End If
            bSuccess = True
         End If
      Catch ex As Exception
         bSuccess = False
         RaiseLoggedEvent("Failed to get Time Zones " + ex.Message, LOG_TYPE.ERROR)
      End Try
      If bSuccess Then
         Dim timezonesDeleted As List(Of BaseData) = GetDeletedRecords("timezones", timezoneDataList)
         If timezonesDeleted.Count > 0 Then
            RaiseTimezonesRemoved(timezonesDeleted)
         End If

         If timezoneDataList.Count > 0 Then
            RaiseTimezonesUpdated(timezoneDataList)
         End If
      End If
      Return bSuccess
   End Function

   ''' <summary>
   ''' Calls the same schedule endpoint with details on and turns each schedule's day details into
   ''' interval rows. The local timezone id comes from the timezones mapping loaded at the start. A
   ''' failed call for any cluster returns False before any removal.
   ''' </summary>
   Private Function UpdateTimeZonesIntervals(clusters As Hashtable) As Boolean
      Dim bSuccess As Boolean = False
      Dim timezoneDataList As List(Of BaseData) = New List(Of BaseData)
      Dim htTimeZones As New Hashtable
      Dim htParams As New Dictionary(Of String, Object)
      htParams.Add("parameters.userTokenGuid", m_sTokenGuid)
      htParams.Add("parameters.requestClusterListBy", "AllClusters")
      Try
         ' Loaded without passing a connection. A lookup miss leaves timezone_id at -1 in
         ' MapTimezoneIntervalData.
         htTimeZones = GetTableMappingsIntoHashTable("timezones")
         If Not clusters Is Nothing Then
            If clusters.Count > 0 Then
               For Each oId As Object In clusters.Keys
                  Dim clusterId As String = CStr(clusters(oId))
                  Dim apiParams As New Dictionary(Of String, Object)
                  apiParams.Add("parameters.userTokenGuid", m_sTokenGuid)
                  apiParams.Add("parameters.loopClusterId", clusterId)
                  apiParams.Add("includeDetails", True)
                  apiParams.Add("includeNeverDays", True)
                  Dim jsonArray As JArray = CType(GetGalaxyRestAPIData("/schedules/listwithdetails", apiParams), JArray)
                  If Not jsonArray Is Nothing Then
                     For Each jobj As JObject In jsonArray
                        Dim timezoneIntervalDataList As List(Of TimezoneIntervalData) = MapTimezoneIntervalData(jobj, CStr(oId), htTimeZones)
                        If Not timezoneIntervalDataList Is Nothing Then
                           If timezoneIntervalDataList.Count > 0 Then
                              timezoneDataList.AddRange(timezoneIntervalDataList)
                           End If
                        End If
                     Next
                  Else
                     Return False
                  End If
               Next
            End If
            bSuccess = True
         End If
      Catch ex As Exception
         bSuccess = False
         RaiseLoggedEvent("Failed to get TimeZone Intervals " + ex.Message, LOG_TYPE.ERROR)
      End Try
      If bSuccess Then
         Dim timezonesDeleted As List(Of BaseData) = GetDeletedRecords("timezone_intervals", timezoneDataList)
         If timezonesDeleted.Count > 0 Then
            RaiseTimezoneIntervalsRemoved(timezonesDeleted)
         End If

         If timezoneDataList.Count > 0 Then
            RaiseTimezoneIntervalsUpdated(timezoneDataList)
         End If
      End If
      Return bSuccess
   End Function

   ''' <summary>
   ''' Each cluster's holidays come from the SpecialDates array of a single object. A response
   ''' without that array adds nothing for the cluster, but the step still succeeds.
   ''' </summary>
   Private Function UpdateHolidays(clusters As Hashtable) As Boolean
      Dim bSuccess As Boolean = False
      Dim holidayDataList As List(Of BaseData) = New List(Of BaseData)

      Try
         If Not clusters Is Nothing Then
            If clusters.Count > 0 Then
               For Each oId As Object In clusters.Keys
                  Dim clusterId As String = CStr(clusters(oId))
                  Dim apiParams As New Dictionary(Of String, Object)
                  apiParams.Add("parameters.userTokenGuid", m_sTokenGuid)
                  apiParams.Add("parameters.loopClusterId", clusterId)
                  Dim jsonObject As JObject = CType(GetGalaxyRestAPIData("/schedules/specialdates", apiParams), JObject)
                  If Not jsonObject Is Nothing Then
                     Dim jsonArray As JArray = CType(jsonObject("SpecialDates"), JArray)
                     If Not jsonArray Is Nothing Then
                        For Each jobj As JObject In jsonArray
                           Dim holidayData As HolidayData = MapHolidaysData(jobj, CStr(clusterId), CStr(oId))
                           If Not holidayData Is Nothing Then
                              holidayDataList.Add(holidayData)
                           End If
                        Next
                     End If
                  Else
                     Return False
                  End If
               Next
            End If
            bSuccess = True
         End If
      Catch ex As Exception
         bSuccess = False
         RaiseLoggedEvent("Failed to get Holidays " + ex.Message, LOG_TYPE.ERROR)
      End Try
      If bSuccess Then
         Dim holidaysDeleted As List(Of BaseData) = GetDeletedRecords("holidays", holidayDataList)
         If holidaysDeleted.Count > 0 Then
            RaiseHolidaysRemoved(holidaysDeleted)
         End If
         If holidayDataList.Count > 0 Then
            RaiseHolidaysUpdated(holidayDataList)
         End If
      End If
      Return bSuccess
   End Function

   ''' <summary>
   ''' Pages through every person, with cards and, when enabled, photos. Each page raises users,
   ''' badges, pictures and group memberships as batches, while only bare external ids are kept
   ''' across pages. After the last page, removals are raised for users, pictures, badges and
   ''' memberships, computed from those collected ids. Company, badge type and group mappings are
   ''' loaded once before paging starts.
   ''' </summary>
   Private Function UpdateUsersBadgesAndPictures(Optional bPartial As Boolean = False) As Boolean
      Dim bSuccess As Boolean = False

      Dim UserJsonObj As JObject = Nothing
      Dim userDataList As List(Of BaseData) = New List(Of BaseData)

      Dim pictureDataList As List(Of BaseData) = New List(Of BaseData)
      Dim badgeDataList As List(Of BaseData) = New List(Of BaseData)
      Dim groupWhiteListDataList As List(Of BaseData) = New List(Of BaseData)

      Dim iTotalApiCount As Integer = 1
      Dim iTotalPulledCount As Integer = 0
      Dim iCurrentPageNumber As Integer = 1

      Dim conn As Common.DbConnection = Nothing
      Dim htCompanies As New Hashtable
      Dim htBadgeTypes As New Hashtable
      Dim htGroup As New Hashtable

      ' A failure while loading the mappings is only logged. Paging goes on, and ids that cannot
      ' be resolved stay unset in the mapped records.
      Try
         conn = g_dbConn.CreateDbConnection
         conn.Open()
         If m_bPullCompanies Then
            htCompanies = GetTableMappingsIntoHashTable("companies", , , conn)
         End If

         htBadgeTypes = GetTableMappingsIntoHashTable("badge_types", , , conn)
         htGroup = GetTableMappingsIntoHashTable("groups", , , conn)
      Catch ex As Exception
         RaiseLoggedEvent("Error on UpdateUsersBadgesAndPictures " + ex.Message, LOG_TYPE.ERROR)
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
         ' Paging stops when the people counted reach TotalItemCount. For example, 1200 people at
         ' page size 500 take three calls. A Nothing page sets the total to 0, which ends the
         ' loop.
         While iTotalPulledCount < iTotalApiCount

            Dim usersListProcessed As List(Of BaseData) = New List(Of BaseData)
            Dim picturesListProcessed As List(Of BaseData) = New List(Of BaseData)
            Dim badgesListProcessed As List(Of BaseData) = New List(Of BaseData)
            Dim groupWhiteListProcessed As List(Of BaseData) = New List(Of BaseData)

            ' With bPartial True no request is made, UserJsonObj stays Nothing and the loop ends
            ' at once. Every call in this class passes no argument, which gives the default False.
            If Not bPartial Then
               Dim paramUserdata As New Dictionary(Of String, Object)
               paramUserdata.Add("parameters.userTokenGuid", m_sTokenGuid)
               paramUserdata.Add("parameters.pageSize", m_iPageSize)
               paramUserdata.Add("parameters.pageNumber", iCurrentPageNumber)
               paramUserdata.Add("parameters.searchBy", "AllRecords")
               If m_bDownloadPictures Then
                  paramUserdata.Add("parameters.includePhoto", True)
               Else
                  paramUserdata.Add("parameters.includePhoto", False)
               End If
               paramUserdata.Add("parameters.includeCards", True)
               paramUserdata.Add("parameters.includeCardLoopDetails", True)

               UserJsonObj = CType(GetGalaxyRestAPIData("/person/getpersonslist", paramUserdata), JObject)
            End If
            If Not UserJsonObj Is Nothing Then
               'This is for the total number of users
               iTotalApiCount = NullToInteger(UserJsonObj("TotalItemCount"), -1)
               iCurrentPageNumber += 1
               'Thi is for the first page of users
               If IsJsonContainsKey(UserJsonObj, "People") Then
                  Dim jsonArray As JArray = CType(UserJsonObj("People"), JArray)
                  iTotalPulledCount += UserJsonObj("People").Count

                  For Each jobj As JObject In jsonArray
                     Dim userData As UserData = MapUser(jobj, htCompanies)
                     If Not userData Is Nothing Then
                        usersListProcessed.Add(userData)
                        ' Only the external id is kept for the final deletion check, so the data
                        ' held across pages is ids rather than full records.
                        Dim baseUser As New BaseData
                        baseUser.external_id = userData.external_id
                        userDataList.Add(baseUser)

                        If m_bDownloadPictures Then
                           Dim pictureData As PictureData = MapPictureData(jobj, userData.external_id)
                           If Not pictureData Is Nothing Then
                              picturesListProcessed.Add(pictureData)
                              ' Pictures, badges and memberships are attached to the user through
                              ' user_id dependencies, and they are also raised in their own
                              ' batches.
                              userData.lstDependencies.Add(New BaseDataDependency("user_id", pictureData, ""))
                              Dim basePicture As New BaseData
                              basePicture.external_id = pictureData.external_id
                              If Not String.IsNullOrWhiteSpace(pictureData.external_id) Then
                                 pictureDataList.Add(basePicture)
                              End If
                           End If
                        End If

                        ' Cards must be an array. A person without one makes the loop throw, which
                        ' ends the whole step in the catch; earlier pages stay raised and no
                        ' removals follow.
                        Dim badgesArray As JArray = CType(jobj("Cards"), JArray)
                        For Each badgesJobj As JObject In badgesArray
                           Dim badgeData As BadgeData = MapBadgeData(badgesJobj, userData.external_id, userData, htBadgeTypes)
                           If Not badgeData Is Nothing Then
                              badgesListProcessed.Add(badgeData)
                              userData.lstDependencies.Add(New BaseDataDependency("user_id", badgeData, ""))
                              Dim baseBadge As New BaseData
                              baseBadge.external_id = badgeData.external_id

                              If Not String.IsNullOrWhiteSpace(badgeData.external_id) Then
                                 badgeDataList.Add(baseBadge)
                              End If
                           End If

                           'groups & timezone
                           Dim accessProfileId As Integer = CInt(badgesJobj("AccessProfile")("ID"))
                           ' Memberships come only from cards that have an access profile. An ID
                           ' of -1 skips that card's LoopsClusters.
                           If Not accessProfileId = -1 Then
                              Dim groupArray As JArray = CType(badgesJobj("LoopsClusters"), JArray)

                              For Each groupJObj As JObject In groupArray
                                 Dim listGroupUserData As List(Of GroupUserData) = MapGroupUsersData(groupJObj, accessProfileId, userData.external_id, htGroup)
                                 If Not listGroupUserData Is Nothing Then
                                    If listGroupUserData.Count > 0 Then
                                       groupWhiteListProcessed.AddRange(listGroupUserData)
                                       For Each groupUserData As GroupUserData In listGroupUserData
                                          userData.lstDependencies.Add(New BaseDataDependency("user_id", groupUserData, ""))
                                          Dim baseGroupUser As New BaseData
                                          baseGroupUser.external_id = groupUserData.external_id
                                          If Not String.IsNullOrWhiteSpace(groupUserData.external_id) Then
                                             groupWhiteListDataList.Add(baseGroupUser)
                                          End If
                                       Next

                                    End If
                                 End If
                              Next
                           End If
                        Next
                     End If
                  Next
                  ' bSuccess turns True once any page holds a People array. A run with no such
                  ' page raises no removals.
                  bSuccess = True
               End If

               ' Each page's users, badges, pictures and memberships are raised as separate
               ' batches right after the page is mapped.
               If usersListProcessed.Count > 0 Then
                  RaiseUsersUpdated(usersListProcessed)
                  RaiseLoggedEvent("Users added : " & iTotalPulledCount, LOG_TYPE.VERBOSE)
               End If

               If badgesListProcessed.Count > 0 Then
                  RaiseBadgesUpdated(badgesListProcessed)
               End If

               If m_bDownloadPictures Then
                  If picturesListProcessed.Count > 0 Then
                     RaisePicturesUpdated(picturesListProcessed)
                  End If
                  picturesListProcessed.Clear()
               End If

               If groupWhiteListProcessed.Count > 0 Then
                  RaiseGroupsUsersUpdated(groupWhiteListProcessed)
               End If

               usersListProcessed.Clear()
               badgesListProcessed.Clear()
               groupWhiteListProcessed.Clear()
            Else
               iTotalApiCount = 0
            End If
         End While

         ' Removals wait until paging ends, so each id list covers every page that was read.
         If bSuccess AndAlso Not bPartial Then
            Dim usersDeleted As List(Of BaseData) = GetDeletedRecords("users", userDataList)

            If Not usersDeleted Is Nothing Then
               If usersDeleted.Count > 0 Then
                  RaiseUsersRemoved(usersDeleted)
               End If
            End If
            Dim picturesDeleted As List(Of BaseData) = GetDeletedRecords("pictures", pictureDataList)
            If Not picturesDeleted Is Nothing Then
               If picturesDeleted.Count > 0 Then
                  RaisePicturesRemoved(picturesDeleted)
               End If
            End If
            Dim badgesDeleted As List(Of BaseData) = GetDeletedRecords("badges", badgeDataList)
            If Not badgesDeleted Is Nothing Then
               If badgesDeleted.Count > 0 Then
                  RaiseBadgesRemoved(badgesDeleted)
               End If
            End If
            Dim usersWhitelistDeleted As List(Of BaseData) = GetDeletedRecords("groups_users", groupWhiteListDataList)
            If Not usersWhitelistDeleted Is Nothing Then
               If usersWhitelistDeleted.Count > 0 Then
                  RaiseGroupsUsersRemoved(usersWhitelistDeleted)
               End If
            End If
         End If

      Catch ex As Exception
         bSuccess = False
         RaiseLoggedEvent("Failed to Get Users Data " + ex.Message, LOG_TYPE.ERROR)
      End Try
      Return bSuccess
   End Function

   ''' <summary>
   ''' Loads the group, reader, schedule and zone mappings. Then, per cluster, it fetches group
   ''' summaries with their members and turns each member into a group-reader record and, when the
   ''' member names an area, a group-zone record.
   ''' </summary>
   Private Function UpdateGroupReadersZonesTimeZones(clusters As Hashtable) As Boolean
      Dim bSuccess As Boolean = False
      Dim groupReaderDataList As List(Of BaseData) = New List(Of BaseData)
      Dim groupZoneDataList As List(Of BaseData) = New List(Of BaseData)
      Dim conn As Common.DbConnection = Nothing
      Dim htGroup As New Hashtable
      Dim htReader As New Hashtable
      Dim htTimezones As New Hashtable
      Dim htZone As New Hashtable()

      ' Failures while loading the mappings are only logged. Lookups then miss and the ids stay
      ' unset.
      Try
         conn = g_dbConn.CreateDbConnection
         conn.Open()
         htGroup = GetTableMappingsIntoHashTable("groups", , , conn)
         htReader = GetTableMappingsIntoHashTable("readers", , , conn)
         htTimezones = GetTableMappingsIntoHashTable("timezones", , , conn)
         htZone = GetTableMappingsIntoHashTable("zones", , , conn)
      Catch ex As Exception
         RaiseLoggedEvent("Error on UpdateGroupReadersZonesTimeZones " + ex.Message, LOG_TYPE.ERROR)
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
         If Not clusters Is Nothing Then
            If clusters.Count > 0 Then

               For Each oId As Object In clusters.Keys
                  Dim clusterId As String = CStr(clusters(oId))

                  Dim apiParams As New Dictionary(Of String, Object)
                  apiParams.Add("parameters.userTokenGuid", m_sTokenGuid)
                  apiParams.Add("parameters.loopClusterId", clusterId)
                  apiParams.Add("parameters.includeUnlimitedAccess", True)
                  apiParams.Add("parameters.includeNoAccess", True)
                  apiParams.Add("parameters.includeMembers", True)

                  ' A failed call yields Nothing and the loop over it throws, ending the step in
                  ' the catch before any removal or update.
                  Dim group As JArray = CType(GetGalaxyRestAPIData("/accessgroup/getsummarylist", apiParams), JArray)
                  For Each groupReaderJobj As JObject In group
                     Dim groupNumber As String = CType(groupReaderJobj("GroupNumber"), String)
                     Dim loopClusterID As String = CType(groupReaderJobj("LoopClusterID"), String)
                     Dim members As JArray = CType(groupReaderJobj("Members"), JArray)
                     If Not members Is Nothing AndAlso members.Count > 0 Then
                        For Each memberJobj As JObject In members
                           Dim groupReaderdata As GroupReaderData = MapGroupReadersTimeZones(memberJobj, loopClusterID, groupNumber, htGroup, htReader, htTimezones)
                           If Not groupReaderdata Is Nothing Then
                              groupReaderDataList.Add(groupReaderdata)
                           End If
                           Dim groupZoneData As GroupZoneData = MapGroupZone(memberJobj, loopClusterID, groupNumber, htGroup, htZone, htTimezones)
                           If Not groupZoneData Is Nothing Then
                              groupZoneDataList.Add(groupZoneData)
                           End If
                        Next
                     End If
                  Next
               Next
            End If
            bSuccess = True
         End If
         ' Removals for both link tables are raised before the updates, and each is computed
         ' against the full list gathered from all clusters.
         If bSuccess Then
            Dim groupReadersDeleted As List(Of BaseData) = GetDeletedRecords("groups_readers", groupReaderDataList)
            If groupReadersDeleted.Count > 0 Then
               If bSuccess Then
                  RaiseGroupsReadersRemoved(groupReadersDeleted)
               End If
            End If

            Dim groupZonesDeleted As List(Of BaseData) = GetDeletedRecords("groups_zones", groupZoneDataList)
            If groupZonesDeleted.Count > 0 Then
               RaiseGroupsZonesRemoved(groupZonesDeleted)
            End If

            If groupReaderDataList.Count > 0 Then
               RaiseGroupsReadersUpdated(groupReaderDataList)
            End If
            If groupZoneDataList.Count > 0 Then
               RaiseGroupsZonesUpdated(groupZoneDataList)
            End If
         End If
      Catch ex As Exception
         bSuccess = False
         RaiseLoggedEvent("Failed to Get Reader Groups: " + ex.Message, LOG_TYPE.ERROR)
      End Try
      Return bSuccess
   End Function

#End Region

#Region "JSON Mapping functions"

   Private Function MapCompany(companyJsonObject As JObject) As CompanyData
      Dim companyData As New CompanyData

      If Not companyJsonObject Is Nothing Then
         companyData.external_id = CStr(companyJsonObject("ID"))
         companyData.name = CStr(companyJsonObject("Name"))
         Return companyData
      End If

      Return Nothing
   End Function

   Private Function MapBadgeTypeData(cardDataFormatJsonObject As JObject) As BadgeTypeData
      Dim badgeTypeData As New BadgeTypeData

      If Not cardDataFormatJsonObject Is Nothing Then
         badgeTypeData.external_id = CStr(cardDataFormatJsonObject("FormatID"))
         badgeTypeData.name = CStr(cardDataFormatJsonObject("Description"))

         If CBool(cardDataFormatJsonObject("UseFullCardCode")) Then
            badgeTypeData.external_data = "1"
         Else
            badgeTypeData.external_data = "0"
         End If

         Return badgeTypeData
      End If

      Return Nothing
   End Function

   ''' <summary>
   ''' Builds a UserData from one person object: names, ids, address, phones, email, start date,
   ''' active flag, optional company and end date, then the configured custom fields. Optional
   ''' sections are read only when IsJsonContainsKey finds them present and not null.
   ''' </summary>
   Private Function MapUser(userJsonObject As JObject, Optional htCompanies As Hashtable = Nothing) As UserData
      Dim userData As New UserData
      If Not userJsonObject Is Nothing Then
         userData.first_name = CStr(userJsonObject("FirstName"))
         userData.last_name = CStr(userJsonObject("LastName"))
         userData.mi = CStr(userJsonObject("MiddleName"))
         userData.external_id = CStr(userJsonObject("PersonID"))

         userData.employee_no = CStr(userJsonObject("CommonID"))
         If IsJsonContainsKey(userJsonObject, "PrimaryAddress") Then
            Dim addressObject As JObject = CType(userJsonObject("PrimaryAddress"), JObject)
            If Not addressObject Is Nothing Then
               userData.address_line_1 = CStr(addressObject("Street1"))
               userData.address_line_2 = CStr(addressObject("Street2"))
               userData.address_city = CStr(addressObject("City"))
               ' State text longer than 25 characters is cut to its first 24, so a 30-character
               ' value keeps 24. An address object without a State key makes ToString throw out to
               ' the caller.
               If addressObject("State").ToString.Length <= 25 Then
                  userData.state = CStr(addressObject("State"))
               Else
                  userData.state = addressObject("State").ToString.Substring(0, 24)
               End If

               userData.address_zip = CStr(addressObject("PostalCode"))
            End If
         End If

         ' The home phone goes to telephone_cell and the work phone goes to telephone.
         If IsJsonContainsKey(userJsonObject, "PhoneHome") Then
            Dim phoneObject As JObject = CType(userJsonObject("PhoneHome"), JObject)
            If Not phoneObject Is Nothing Then
               userData.telephone_cell = CStr(phoneObject("Value"))
            End If
         End If

         If IsJsonContainsKey(userJsonObject, "PhoneWork") Then
            Dim phoneObject As JObject = CType(userJsonObject("PhoneWork"), JObject)
            If Not phoneObject Is Nothing Then
               userData.telephone = CStr(phoneObject("Value"))
            End If
         End If

         If IsJsonContainsKey(userJsonObject, "CardholdersEx") Then
            Dim cardHolderExObj As JObject = CType(userJsonObject("CardholdersEx"), JObject)
            If Not cardHolderExObj Is Nothing Then
               userData.email = CStr(cardHolderExObj("EmailAddress"))
            End If
         End If

         If IsJsonContainsKey(userJsonObject, "DateAdded") Then
            Dim addDate As Object = CType(userJsonObject("DateAdded"), Object)
            If IsDateHasValue(addDate) Then
               userData.start_date = DateTime.Parse(addDate)
            End If
         End If

         ' active is set only when Inactive is present; otherwise it keeps the UserData default.
         If IsJsonContainsKey(userJsonObject, "Inactive") Then
            If CBool(userJsonObject("Inactive")) Then
               userData.active = False
            Else
               userData.active = True
            End If
         End If

         If m_bPullCompanies Then
            If Not htCompanies Is Nothing Then
               If IsJsonContainsKey(userJsonObject, "Customer") Then
                  Dim customerJObj As JObject = CType(userJsonObject("Customer"), JObject)
                  ' Companies are looked up by the plain server id text, and only for ids above
                  ' zero.
                  Dim iCompanyId As Integer = CInt(customerJObj("ID"))
                  If iCompanyId > 0 Then
                     If htCompanies.ContainsKey(iCompanyId.ToString()) Then
                        userData.company_id = CInt(htCompanies(iCompanyId.ToString()))
                     End If
                  End If
               End If
            End If
         End If

         ' With end-date comparison on, the end date is the earliest of Date1, Date2 and
         ' BirthDate, and all three must be present. For example, Date1 in March, Date2 in June
         ' and BirthDate in January of the same year gives January. Only a strict minimum selects
         ' Date1 or Date2; equal earliest values fall through to BirthDate.
         If m_bCompareUserEndDates Then
            If IsJsonContainsKey(userJsonObject, "Dates") Then
               Dim datesObject As JObject = CType(userJsonObject("Dates"), JObject)
               If Not datesObject Is Nothing AndAlso datesObject.Count > 0 Then
                  Dim date1 As Object = CType(datesObject("Date1"), Object)
                  Dim date2 As Object = CType(datesObject("Date2"), Object)
                  Dim birthDate As Object = CType(datesObject("BirthDate"), Object)

                  Try
                     If IsDateHasValue(date1) AndAlso IsDateHasValue(date2) AndAlso IsDateHasValue(birthDate) Then

                        'Convert three dates
                        Dim dtDate1 As Date = Date.Parse(date1)
                        Dim dtDate2 As Date = Date.Parse(date2)
                        Dim dtBirthDate As Date = Date.Parse(birthDate)
                        Dim dtUserEndDate As Date = Date.MinValue

                        If dtDate1 < dtDate2 AndAlso dtDate1 < dtBirthDate Then
                           dtUserEndDate = dtDate1
                        ElseIf dtDate2 < dtDate1 AndAlso dtDate2 < dtBirthDate Then
                           dtUserEndDate = dtDate2
                        Else 'Birthdate has the minimum value
                           dtUserEndDate = dtBirthDate
                        End If

                        userData.end_date = dtUserEndDate

                        If dtUserEndDate < Date.Now.Date Then
                           'End Date Expired 
                           userData.external_data_2 = USER_INSURANCE_POLICY_DATE_EXPIRED
                        End If
                     Else
                        'End date not set
                        userData.external_data_2 = USER_INSURANCE_POLICY_DATE_NOT_SET
                     End If
                  Catch ex As Exception
                     ' A parse failure on any of the three dates is treated the same as a date
                     ' that is not set.
                     userData.external_data_2 = USER_INSURANCE_POLICY_DATE_NOT_SET
                  End Try
               Else
                  'End date not set
                  userData.external_data_2 = USER_INSURANCE_POLICY_DATE_NOT_SET
               End If
            End If
         End If

         ' Missing sections arrive as Nothing, and SetUDFsForUser skips the sources that need
         ' them.
         Dim generalPurposeTextJObject As JObject = CType(userJsonObject("GeneralPurposeText"), JObject)
         Dim generalPurposeReferenceJObject As JObject = CType(userJsonObject("GeneralPurposeReference"), JObject)
         Dim recordTypeJObject As JObject = CType(userJsonObject("RecordType"), JObject)
         Dim datesJObject As JObject = CType(userJsonObject("Dates"), JObject)
         SetUDFsForUser(userData, m_htUserCustomFields, generalPurposeTextJObject, generalPurposeReferenceJObject, recordTypeJObject, datesJObject)

         Return userData
      End If
      Return Nothing
   End Function

   ''' <summary>
   ''' For each configured source key, it takes the value from GeneralPurposeText first. Otherwise
   ''' it uses the record type name, one of the three Dates entries, or the Text of a
   ''' GeneralPurposeReference ItemN. The value goes to parseUDFData with the destination name. With
   ''' no mappings configured, ud.htCustomFields is left untouched.
   ''' </summary>
   Private Sub SetUDFsForUser(ByRef ud As UserData, htTypeFields As Hashtable, generalPurposeTextJObject As JObject, generalPurposeReferenceJObject As JObject, recordTypeJObject As JObject, datesJObj As JObject)
      If Not htTypeFields Is Nothing AndAlso htTypeFields.Count > 0 Then
         Dim htCustomFields As New Hashtable 'Collect U.D.F's in this table
         Dim udType As Type = GetType(UserData)
         For Each key As Object In htTypeFields.Keys()
            Dim fieldKey As String = CStr(key)
            If Not String.IsNullOrWhiteSpace(fieldKey) Then
               Dim destKey As String = CStr(htTypeFields.Item(fieldKey))


               If Not String.IsNullOrWhiteSpace(destKey) Then
                  If Not generalPurposeTextJObject Is Nothing AndAlso IsJsonContainsKey(generalPurposeTextJObject, fieldKey) Then
                     Dim udfSourceValue As String = CStr(generalPurposeTextJObject(fieldKey))
                     parseUDFData(destKey, udfSourceValue, htCustomFields, udType, ud)
                  ElseIf fieldKey = "RecordType" Then
                     If IsJsonContainsKey(recordTypeJObject, "Name") Then
                        Dim udfSourceValue As String = CStr(recordTypeJObject("Name"))
                        parseUDFData(destKey, udfSourceValue, htCustomFields, udType, ud)
                     End If
                  ElseIf fieldKey = "BirthDate" Then
                     If IsJsonContainsKey(datesJObj, "BirthDate") Then
                        Dim dtBirthDate As Date = Date.Parse(CType(datesJObj("BirthDate"), String))
                        ' Assigning the parsed Date to a String formats it with the current
                        ' culture, so the destination receives culture-dependent date text.
                        Dim udfSourceValue As String = dtBirthDate
                        parseUDFData(destKey, udfSourceValue, htCustomFields, udType, ud)
                        dtBirthDate = CDate(udfSourceValue)
                     End If
                  ElseIf fieldKey = "Date1" Then
                     If IsJsonContainsKey(datesJObj, "Date1") Then
                        Dim dtBirthDate As Date = Date.Parse(CType(datesJObj("Date1"), String))
                        Dim udfSourceValue As String = dtBirthDate
                        parseUDFData(destKey, udfSourceValue, htCustomFields, udType, ud)
                        dtBirthDate = CDate(udfSourceValue)
                     End If
                  ElseIf fieldKey = "Date2" Then
                     If IsJsonContainsKey(datesJObj, "Date2") Then
                        Dim dtBirthDate As Date = Date.Parse(CType(datesJObj("Date2"), String))
                        Dim udfSourceValue As String = dtBirthDate
                        parseUDFData(destKey, udfSourceValue, htCustomFields, udType, ud)
                        dtBirthDate = CDate(udfSourceValue)
                     End If
                  ElseIf Not generalPurposeReferenceJObject Is Nothing Then
                     ' Only the Item whose name equals the key is used. For example, the key Item3
                     ' reads the Text of GeneralPurposeReference.Item3.
                     For iItemIndex = 1 To 10
                        Dim strItem As String = "Item" & iItemIndex.ToString()
                        If IsJsonContainsKey(generalPurposeReferenceJObject, strItem) AndAlso fieldKey = strItem Then
                           Dim referenceJObj As JObject = CType(generalPurposeReferenceJObject(strItem), JObject)
                           Dim udfSourceValue As String = CStr(referenceJObj("Text"))
                           parseUDFData(destKey, udfSourceValue, htCustomFields, udType, ud)
                        End If
                     Next
                  End If
               End If
            End If

         Next
         ' The collected table replaces the user's custom fields instead of merging into them.
         ud.htCustomFields = htCustomFields
      End If
   End Sub

   ''' <summary>
   ''' A destination containing (UDF goes into htCustomFields under the number that ParseUDFText
   ''' extracts (0 if it does not parse), and empty values are dropped. Any other destination is
   ''' taken as the name of a UserData field set by reflection. An unknown name throws
   ''' NullReferenceException, and a field that is not a String throws from SetValue.
   ''' </summary>
   Private Sub parseUDFData(ByRef sDest As String, ByRef sValue As String, ByRef htCustomFields As Hashtable, ByRef udType As Type, ByRef ud As UserData)
      If sDest.Contains("(UDF") Then
         Dim udfNumber As String = ParseUDFText(sDest)
         If Not String.IsNullOrEmpty(udfNumber) Then
            Dim udfTypeInt As Integer = -1
            Integer.TryParse(udfNumber, udfTypeInt)
            If Not sValue Is Nothing AndAlso Not String.IsNullOrEmpty(NullToString(sValue)) Then
               'XPE2.0 use hashtable for user data fields and UDF
               htCustomFields(udfTypeInt) = sValue
            End If
         End If
      Else
         Dim specifiedField As System.Reflection.FieldInfo = udType.GetField(sDest)
         specifiedField.SetValue(ud, sValue)
      End If
   End Sub


   ''' <summary>
   ''' Returns a picture keyed by the user's external id when SmallPhoto holds valid base64. Empty
   ''' or undecodable text gives Nothing, so no picture record is raised for that user.
   ''' </summary>
   Public Function MapPictureData(userJsonObject As JObject, userExternalId As String) As PictureData
      Dim pictureData As New PictureData
      If (IsJsonContainsKey(userJsonObject, "SmallPhoto")) AndAlso Not CStr(userJsonObject("SmallPhoto")) Is Nothing Then
         pictureData.external_id = userExternalId

         'set userdata photo_file field to photo data
         Dim binaryPhotoData() As Byte = Nothing
         'Get string data and convert to byte() format.
         Try
            If IsJsonContainsKey(userJsonObject, "SmallPhoto") AndAlso Not String.IsNullOrEmpty(userJsonObject("SmallPhoto").ToString) Then
               binaryPhotoData = Convert.FromBase64String(CStr(userJsonObject("SmallPhoto")))
            End If
         Catch ex As Exception
            binaryPhotoData = Nothing
         End Try

         If Not binaryPhotoData Is Nothing Then
            pictureData.picture = binaryPhotoData
         Else
            pictureData = Nothing
         End If
         Return pictureData
      End If
      Return Nothing
   End Function

   ''' <summary>
   ''' Builds a badge from one card. external_id is CardID:PersonID, and external_data holds the
   ''' bare CardID that AddActivity sends back. The badge number depends on the badge type's
   ''' full-code flag read from the database. Validity text comes from the card's disabled flag, the
   ''' user's state and end date, and the card's activation and expiry. Any exception returns
   ''' Nothing after logging.
   ''' </summary>
   Public Function MapBadgeData(JsonObject As JObject, userExternalId As String, userData As UserData, Optional htBadgeTypes As Hashtable = Nothing) As BadgeData
      Dim badgeData As New BadgeData
      Dim dtActivationDate As Date = New DateTime(1970, 1, 1)
      Dim dtExpireDate As Date = New DateTime(1970, 1, 1)
      Dim bValidActivationDate As Boolean = False
      Dim bValidExpirationDate As Boolean = False
      Try
         If Not JsonObject Is Nothing Then
            Dim cardId As String = CStr(JsonObject("CardID"))
            Dim cardNumber As String = CStr(JsonObject("Description"))
            Dim fullCardCode As String = CStr(JsonObject("FullCardCode"))

            badgeData.external_id = cardId & ":" & userExternalId
            badgeData.external_data = cardId

            'badge type
            Dim formatID As String = CStr(JsonObject("DataFormat"))
            If Not htBadgeTypes Is Nothing AndAlso htBadgeTypes.ContainsKey(GetExternalIDPrefix() & formatID) Then
               badgeData.badge_type_id = CInt(htBadgeTypes(GetExternalIDPrefix() & formatID))
            End If
            Dim errBadgeType As String = ""
            ' One badge_types query runs per card to confirm that the type still exists. If it
            ' does not, no badge number is set here.
            Dim badgeTypeRows As DataRowCollection = g_dbConn.GetDataRowsBySQL("select * from badge_types where id ='" & badgeData.badge_type_id & "' AND deleted_at IS NULL and external_id IS NOT NULL", , , errBadgeType)
            If Not badgeTypeRows Is Nothing AndAlso badgeTypeRows.Count > 0 Then
               ' Full-code types need FullCardCode. Without it, the badge is returned at once as
               ' INVALID BADGE and no dates are read.
               If DirectCast(New BadgeTypeData(badgeTypeRows(0)), BaseData).external_data = "1" Then
                  If String.IsNullOrEmpty(fullCardCode) Then
                     badgeData.invalid = "INVALID BADGE"
                     Return badgeData
                  Else
                     badgeData.badge_no = fullCardCode
                  End If
               Else
                  ' Other types split CardParts on the colon into facility and number, so 12:3456
                  ' gives facility 12 and badge 3456. Without a colon, FullCardCode is used as the
                  ' number.
                  Dim cardParts() As String = CStr(JsonObject("CardParts")).Split(":")
                  If cardParts.Length > 1 Then
                     badgeData.facility_code = Ralvaria.Utilities.modGeneral.NullToString(cardParts(0), "")
                     badgeData.badge_no = Ralvaria.Utilities.modGeneral.NullToString(cardParts(1), "")
                  Else
                     badgeData.badge_no = fullCardCode
                  End If
               End If
            End If
            Dim activationObject = CType(JsonObject("Activation"), JObject)
            Dim expirationObject = CType(JsonObject("Expiration"), JObject)
            Dim activationDate As Object = activationObject("ActivationDate")
            ' Dates may arrive as Date tokens or as text. A parse failure leaves the date unset
            ' and its flag False, which only skips the matching check below.
            If Not String.IsNullOrEmpty(CType(activationObject("ActivationDate"), String)) Then
               Try
                  If TypeOf activationDate Is Date Then
                     badgeData.activation_date = CDate(activationDate)
                  Else
                     badgeData.activation_date = Date.Parse(activationDate)
                  End If

                  dtActivationDate = badgeData.activation_date
                  bValidActivationDate = True
               Catch ex As Exception
                  bValidActivationDate = False
               End Try
            End If
            Dim expirationTime As Object = expirationObject("ExpireDateTime")

            If Not String.IsNullOrEmpty(CType(expirationObject("ExpireDateTime"), String)) Then
               Try

                  If TypeOf expirationTime Is Date Then
                     badgeData.expiration_date = CDate(expirationTime)
                  Else
                     badgeData.expiration_date = Date.Parse(expirationTime)
                  End If
                  dtExpireDate = badgeData.expiration_date
                  bValidExpirationDate = True
               Catch ex As Exception
                  bValidExpirationDate = False
               End Try
            End If

            ' Validity checks run in this order: a disabled card, then an inactive user, then the
            ' user end-date text, and the expiry mode only when end-date comparison is off. The
            ' first matching branch decides, so an inactive user's card is never checked for
            ' expiry.
            If CBool(JsonObject("Disabled")) Then
               If Not m_bIgnoreBadgeInvalidation Then
                  badgeData.invalid = "BADGE DISABLED"
               Else
                  If m_bCompareUserEndDates AndAlso Not String.IsNullOrEmpty(userData.external_data_2) Then
                     badgeData.invalid = userData.external_data_2
                  End If
               End If

            Else
               'Check activation date and deactivate date
               If Not userData.active Then
                  badgeData.invalid = "USER INACTIVE"
               ElseIf m_bCompareUserEndDates Then
                  If Not String.IsNullOrEmpty(userData.external_data_2) Then
                     badgeData.invalid = userData.external_data_2
                  End If
               ElseIf CInt(expirationObject("Mode")("Mode")) > 0 Then
                  If String.IsNullOrEmpty(CStr(expirationObject("ExpireDateTime"))) Then
                     badgeData.invalid = "INACTIVE BADGE"
                  ElseIf bValidActivationDate And dtActivationDate > DateAndTime.Now Then
                     badgeData.invalid = "BADGE NOT ACTIVE YET"
                  ElseIf bValidExpirationDate And dtExpireDate <= DateAndTime.Now Then
                     badgeData.invalid = "BADGE EXPIRATION DATE EXCEEDED: " + NullToDate(badgeData.expiration_date).ToShortDateString()
                  End If
               End If
            End If
         Else
            badgeData = Nothing
         End If
      Catch ex As Exception
         badgeData = Nothing
         RaiseLoggedEvent("Error Occured in User Badge mapping!!" + ex.Message, LOG_TYPE.ERROR)
      End Try
      Return badgeData
   End Function

   ''' <summary>
   ''' One reader per door, keyed by DoorId, with DoorId in external_data and the cluster id in
   ''' external_data_2. GetActivitiesFromDM matches the prefix plus DoorId against these readers'
   ''' external_id.
   ''' </summary>
   Public Function MapReader(jsonObject As JObject) As ReaderData
      Dim readerData As New ReaderData
      If Not jsonObject Is Nothing Then
         readerData.external_id = jsonObject("DoorId").ToString
         readerData.name = CStr(jsonObject("Name"))
         readerData.external_data = CStr(jsonObject("DoorId"))
         readerData.external_data_2 = CStr(jsonObject("LoopClusterID"))
         Return readerData
      End If
      Return Nothing
   End Function

   ''' <summary>
   ''' Door external_id is the cluster id and the DoorId, so cluster 2 and door 15 give 2:15, and
   ''' the name gets a dr_ prefix.
   ''' </summary>
   Public Function MapDoors(jsonObject As JObject) As DoorData
      Dim doorData As New DoorData
      If Not jsonObject Is Nothing Then
         doorData.external_id = jsonObject("LoopClusterID").ToString & ":" & jsonObject("DoorId").ToString
         doorData.name = "dr_" & jsonObject("Name").ToString
         doorData.external_data = jsonObject("LoopClusterID").ToString
         Return doorData
      End If
      Return Nothing
   End Function

   ''' <summary>
   ''' external_id is the cluster id and the GroupNumber, for example 4:12, the key that
   ''' groupUserAccessProfile and the group-link mappers rebuild. The name is prefixed with the
   ''' cluster name.
   ''' </summary>
   Public Function MapGroupData(jsonObject As JObject, clusterId As String, loopName As String) As GroupData
      Dim groupData As New GroupData
      If Not jsonObject Is Nothing Then
         groupData.external_id = clusterId & ":" & jsonObject("GroupNumber").ToString
         groupData.name = loopName & ":" & jsonObject("Name").ToString
         groupData.external_data = CStr(jsonObject("GroupNumber"))
         groupData.external_data_2 = CStr(jsonObject("CrisisGroupNumber"))
         Return groupData
      End If
      Return Nothing
   End Function

   ''' <summary>
   ''' Each LoopsClusters entry can hold AccessGroup1 to AccessGroup4. Groups numbered -1 are
   ''' skipped, and each remaining one becomes a GroupUserData carrying the access profile id in
   ''' external_data. groupUserAccessProfile drops duplicates within this entry. An exception
   ''' returns Nothing, which the caller skips.
   ''' </summary>
   Private Function MapGroupUsersData(jsonObject As JObject, accessProfileId As Integer, userExternalId As String, htGroups As Hashtable) As List(Of GroupUserData)
      Dim listGroupUserData As New List(Of GroupUserData)
      Dim recordKey As String
      Try
         If Not jsonObject Is Nothing Then

            For i As Integer = 1 To 4
               recordKey = "AccessGroup" & i.ToString
               If IsJsonContainsKey(jsonObject, recordKey) Then

                  Dim AccessProfileObj As JObject = CType(jsonObject(recordKey), JObject)
                  If CInt(AccessProfileObj("GroupNumber")) <> -1 Then
                     Dim groupUserData As New GroupUserData
                     groupUserData.external_data = accessProfileId
                     groupUserAccessProfile(AccessProfileObj, userExternalId, htGroups, groupUserData, listGroupUserData)
                  End If
               End If
            Next
         End If

      Catch ex As Exception
         listGroupUserData = Nothing
         RaiseLoggedEvent("Error Occured in Groups Users mapping!!" + ex.Message, LOG_TYPE.ERROR)
      End Try
      Return listGroupUserData
   End Function
   ''' <summary>
   ''' this mapping will handle both groups_reader and groups_timzone
   ''' </summary>
   ''' <param name="jsonObject"></param>
   ''' <param name="clusterId"></param>
   ''' <param name="groupNumber"></param>
   ''' <param name="htGroups"></param>
   ''' <param name="htReaders"></param>
   ''' <param name="htTimezones"></param>
   ''' <returns></returns>
   Private Function MapGroupReadersTimeZones(jsonObject As JObject, clusterId As String, groupNumber As String, htGroups As Hashtable, htReaders As Hashtable, htTimezones As Hashtable) As GroupReaderData
      ' Group, reader or schedule lookups that miss leave those ids unset, but the record is still
      ' returned.
      Dim groupReaderData As GroupReaderData = Nothing

      Try
         If Not jsonObject Is Nothing Then
            groupReaderData = New GroupReaderData
            'group
            Dim sGroupExternalId As String = clusterId & ":" & groupNumber
            If htGroups.ContainsKey(GetExternalIDPrefix() & sGroupExternalId) Then
               groupReaderData.group_id = CInt(htGroups(GetExternalIDPrefix() & sGroupExternalId))
            End If

            'reader
            Dim sReaderExternalId As String = jsonObject("DoorId").ToString
            If htReaders.ContainsKey(GetExternalIDPrefix() & sReaderExternalId) Then
               groupReaderData.reader_id = CInt(htReaders(GetExternalIDPrefix() & sReaderExternalId))
            End If

            'timezone
            Dim sTimeZoneNumber As String = CStr(jsonObject("ScheduleNumber"))
            Dim sTimeZoneExternalId As String = clusterId & ":" & sTimeZoneNumber
            If htTimezones.ContainsKey(GetExternalIDPrefix() & sTimeZoneExternalId) Then
               groupReaderData.timezone_id = CInt(htTimezones(GetExternalIDPrefix() & sTimeZoneExternalId))
            End If

            ' For example, cluster 4, group 12 and door 15 give 4:12:15.
            groupReaderData.external_id = sGroupExternalId & ":" & sReaderExternalId
            Return groupReaderData
         End If

         Return Nothing
      Catch ex As Exception

         Return Nothing
      End Try

   End Function

   ''' <summary>
   ''' Only a member whose WhosInArea is an object gives a record; any other member returns Nothing.
   ''' external_id orders group, cluster and area, for example 12:4:3, unlike the cluster-first keys
   ''' used elsewhere.
   ''' </summary>
   Private Function MapGroupZone(jsonObject As JObject, clusterId As String, groupNumber As String, htGroups As Hashtable, htZones As Hashtable, htTimeZones As Hashtable) As GroupZoneData
      Dim groupZoneData As GroupZoneData = Nothing

      Try
         If Not jsonObject Is Nothing Then
            groupZoneData = New GroupZoneData
            Dim whoisinareaObj As Object = jsonObject("WhosInArea")
            If TypeOf whoisinareaObj Is JObject Then
               If whoisinareaObj Is Nothing Then
                  Return Nothing
               End If
               Dim sZoneNumber As String = whoisinareaObj("AreaNumber")
               groupZoneData.external_id = groupNumber & ":" & clusterId & ":" & sZoneNumber

               'group
               Dim sGroupExternalId As String = clusterId & ":" & groupNumber
               If htGroups.ContainsKey(GetExternalIDPrefix() & sGroupExternalId) Then
                  groupZoneData.group_id = CInt(htGroups(GetExternalIDPrefix() & sGroupExternalId))
               End If

               'zone
               Dim sZoneExternalId As String = clusterId & ":" & sZoneNumber
               If htZones.ContainsKey(GetExternalIDPrefix() & sZoneExternalId) Then
                  groupZoneData.zone_id = CInt(htZones(GetExternalIDPrefix() & sZoneExternalId))
               End If

               'timezone
               Dim sTimeZoneNumber As String = CStr(jsonObject("ScheduleNumber"))
               Dim sTimeZoneExternalId As String = clusterId & ":" & sTimeZoneNumber
               If htTimeZones.ContainsKey(GetExternalIDPrefix() & sTimeZoneExternalId) Then
                  groupZoneData.timezone_id = CInt(htTimeZones(GetExternalIDPrefix() & sTimeZoneExternalId))
               End If

               Return groupZoneData
            End If

         Else
            Return Nothing
         End If

         Return Nothing
      Catch ex As Exception

         Return Nothing
      End Try

   End Function

   ''' <summary>
   ''' external_id is the cluster id and the AreaNumber. The area number and cluster id are also
   ''' kept in external_data and external_data_2, which the occupancy query reads back. A zone named
   ''' exactly ** OUT ** is flagged as the outside zone.
   ''' </summary>
   Public Function MapZoneData(jsonObject As JObject, loopName As String) As ZoneData
      Dim zoneData As New ZoneData
      If Not jsonObject Is Nothing Then
         Dim sZoneName As String = CStr(jsonObject("Name"))
         zoneData.external_id = jsonObject("LoopClusterID").ToString & ":" & jsonObject("AreaNumber").ToString
         zoneData.name = loopName & ":" & sZoneName
         zoneData.description = CStr(jsonObject("Notes"))
         zoneData.external_data = jsonObject("AreaNumber").ToString
         zoneData.external_data_2 = jsonObject("LoopClusterID").ToString


         If sZoneName = "** OUT **" Then
            zoneData.zone_outside = True
         End If

         Return zoneData

      Else
         Return Nothing
      End If
      Return Nothing
   End Function

   ''' <summary>
   ''' external_id is the cluster id and the ScheduleNumber, matching the key that
   ''' MapGroupReadersTimeZones and MapGroupZone build.
   ''' </summary>
   Public Function MapTimeZoneData(jsonObject As JObject) As TimezoneData
      Dim timezoneData As New TimezoneData
      If Not jsonObject Is Nothing Then
         Dim sTimeZoneName As String = CStr(jsonObject("Name"))
         Dim sTimeZoneNumber As String = CStr(jsonObject("ScheduleNumber"))
         Dim sClusterId As String = CStr(jsonObject("LoopClusterID"))

         timezoneData.external_id = sClusterId & ":" & sTimeZoneNumber
         timezoneData.name = sTimeZoneName
         Return timezoneData
      End If
      Return Nothing
   End Function

   ''' <summary>
   ''' Turns one schedule's day details into interval rows. With FifteenMinuteDetails, each day
   ''' becomes a row keyed cluster:schedule:DayTypeCode, with its weekday flag set from DayType.
   ''' Otherwise each OneMinuteDetails day type becomes a row numbered 1, 2 and so on in order, with
   ''' no weekday flag. A schedule with neither gives an empty list.
   ''' </summary>
   Public Function MapTimezoneIntervalData(jsonObject As JObject, loopName As String, htTimeZones As Hashtable) As List(Of TimezoneIntervalData)
      Dim timezoneIntervalDataList As New List(Of TimezoneIntervalData)
      If Not jsonObject Is Nothing Then
         ' Stays -1 when the unprefixed cluster:schedule key is not in the mapping, and CInt then
         ' gives timezone_id -1.
         Dim sTimezoneId As String = -1
         Dim loopClusterID = CStr(jsonObject("LoopClusterID"))
         Dim sTimeZoneNumber As String = CStr(jsonObject("ScheduleNumber"))
         Dim sTimeZoneExternalId As String = loopClusterID & ":" & sTimeZoneNumber
         If Not htTimeZones Is Nothing AndAlso htTimeZones.ContainsKey(sTimeZoneExternalId) Then
            sTimezoneId = CStr(htTimeZones(sTimeZoneExternalId))
         End If
         Dim fifteenMinuteDetailsObjs = jsonObject("FifteenMinuteDetails")
         If TypeOf fifteenMinuteDetailsObjs Is JObject Then
            If Not fifteenMinuteDetailsObjs Is Nothing Then
               Dim jarray As JArray = CType(fifteenMinuteDetailsObjs("Days"), JArray)
               For Each jobj As JObject In jarray
                  Dim timezoneIntervalData As TimezoneIntervalData = New TimezoneIntervalData
                  Dim daytype = CStr(jobj("DayType"))
                  Dim daytypecode = CStr(jobj("DayTypeCode"))

                  timezoneIntervalData.external_id = sTimeZoneExternalId & ":" & daytypecode
                  timezoneIntervalData.timezone_id = CInt(sTimezoneId)

                  Dim timeinterval_array = CType(jobj("TimeIntervals"), JArray)
                  For Each tinterval In timeinterval_array
                     Dim start_time As String = CStr(tinterval("Start"))
                     Dim end_time As String = CStr(tinterval("End"))
                     ' Times are parsed onto a fixed day, so Start 08:00 becomes 08:00 on that
                     ' day. Text that does not parse throws out to the caller's catch.
                     Dim tStartTimeHHMM As Date = DateTime.Parse("1970-01-01 " & start_time)
                     Dim tEndTimeHHMM As Date = DateTime.Parse("1970-01-01 " & end_time)
                     timezoneIntervalData.start_time = tStartTimeHHMM
                     timezoneIntervalData.end_time = tEndTimeHHMM
                  Next

                  Select Case daytype
                     Case "Sunday"
                        timezoneIntervalData.sunday = True
                     Case "Monday"
                        timezoneIntervalData.monday = True
                     Case "Tuesday"
                        timezoneIntervalData.tuesday = True
                     Case "Wednesday"
                        timezoneIntervalData.wednesday = True
                     Case "Thursday"
                        timezoneIntervalData.thursday = True
                     Case "Friday"
                        timezoneIntervalData.friday = True
                     Case "Saturday"
                        timezoneIntervalData.saturday = True
                  End Select

                  timezoneIntervalDataList.Add(timezoneIntervalData)
               Next
            End If
         Else
            Dim oneminuteDetailsObjs = jsonObject("OneMinuteDetails")
            If TypeOf oneminuteDetailsObjs Is JObject Then
               If Not oneminuteDetailsObjs Is Nothing Then
                  Dim jarray As JArray = CType(oneminuteDetailsObjs("DayTypes"), JArray)
                  Dim count As Integer = 0
                  For Each jobj As JObject In jarray
                     count += 1
                     Dim timezoneIntervalData As TimezoneIntervalData = New TimezoneIntervalData
                     timezoneIntervalData.external_id = sTimeZoneExternalId & ":" & count
                     timezoneIntervalData.timezone_id = CInt(sTimezoneId)

                     Dim start_time As String = ""
                     Dim end_time As String = ""

                     Dim timeinterval_array = CType(jobj("TimeIntervals"), JArray)
                     For Each tinterval In timeinterval_array
                        start_time = CStr(tinterval("Start"))
                        end_time = CStr(tinterval("End"))
                        Dim tStartTimeHHMM As Date = DateTime.Parse("1970-01-01 " & start_time)
                        Dim tEndTimeHHMM As Date = DateTime.Parse("1970-01-01 " & end_time)
                        timezoneIntervalData.start_time = tStartTimeHHMM
                        timezoneIntervalData.end_time = tEndTimeHHMM
                     Next

                     timezoneIntervalDataList.Add(timezoneIntervalData)
                  Next
               End If
            End If
         End If
         Return timezoneIntervalDataList
      Else
         Return Nothing
      End If
      Return Nothing
   End Function

   ''' <summary>
   ''' A holiday lasts one day from CalendarDate: the end is the start plus 23.99 hours, which is
   ''' 23:59:24. external_id is the cluster id, the DayTypeNumber and the start's milliseconds since
   ''' the epoch; a start one day after the epoch gives 86400000. Any failure returns Nothing.
   ''' </summary>
   Public Function MapHolidaysData(jsonObject As JObject, clusterId As String, clusterName As String) As HolidayData
      Dim holidayData As New HolidayData
      If Not jsonObject Is Nothing Then
         Try
            holidayData.external_data = CStr(jsonObject("DayTypeName"))
            holidayData.name = CStr(jsonObject("Title"))
            holidayData.description = jsonObject("DayTypeName").ToString
            holidayData.start_date = NullToDate(jsonObject("CalendarDate")).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")
            Dim dtEndDate As Date = holidayData.start_date.AddHours(23.99)
            holidayData.end_date = dtEndDate

            Dim jan1st1970 As New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
            Dim longInMillis As Long = CType((holidayData.start_date - jan1st1970).TotalMilliseconds, Long)

            holidayData.external_id = clusterId & ":" & jsonObject("DayTypeNumber").ToString & ":" & longInMillis
            Return holidayData
         Catch ex As Exception
            Return Nothing
         End Try
      Else
         Return Nothing
      End If
      Return Nothing
   End Function

   ''' <summary>
   ''' Builds an occupancy record for one person in one area. It sets the prefixed PersonID, the
   ''' local reader and zone ids from the mappings, and both timestamps from LastAccessTime
   ''' converted from server time to UTC. An unmatched reader or zone, or a time that does not
   ''' parse, leaves that field unset.
   ''' </summary>
   Public Function MapUserLastZone(loopClusterID As String, areaNumber As String, jsonObject As JObject, htReaders As Hashtable, htZone As Hashtable) As UserLastZoneData
      Dim zoneData As New UserLastZoneData
      If Not jsonObject Is Nothing Then
         zoneData.external_id = GetExternalIDPrefix() & CStr(jsonObject("PersonID"))

         'reader id
         Dim sReaderExternalId = GetExternalIDPrefix() & jsonObject("ReaderID").ToString
         If Not htReaders Is Nothing AndAlso htReaders.ContainsKey(sReaderExternalId) Then
            zoneData.last_seen_reader_id = CInt(htReaders(sReaderExternalId))
         End If
         'set current zone id
         Dim sZoneExternalId = GetExternalIDPrefix() & loopClusterID & ":" & areaNumber
         If Not htZone Is Nothing AndAlso htZone.ContainsKey(sZoneExternalId) Then
            zoneData.current_zone_id = CInt(htZone(sZoneExternalId))
         End If

         'last zonetime
         If IsJsonContainsKey(jsonObject, "LastAccessTime") Then
            Dim LastAccessTime As Object = jsonObject("LastAccessTime")
            If Not String.IsNullOrEmpty(CStr(LastAccessTime)) Then
               Try
                  If TypeOf LastAccessTime Is Date Then
                     Dim dtLastSeentime As Date = TimeZoneInfo.ConvertTimeToUtc(CDate(LastAccessTime), m_serverTimezoneInfo)
                     zoneData.last_seen_timestamp = dtLastSeentime
                     zoneData.current_zone_timestamp = dtLastSeentime
                  Else
                     Dim dtLastSeentime As Date = TimeZoneInfo.ConvertTimeToUtc(Date.Parse(CStr(LastAccessTime)), m_serverTimezoneInfo)
                     zoneData.last_seen_timestamp = dtLastSeentime
                     zoneData.current_zone_timestamp = dtLastSeentime
                  End If

               Catch ex As Exception
                  'Wrong timestamp value
               End Try
            End If
         End If
         Return zoneData
      Else
         Return Nothing
      End If
      Return Nothing
   End Function

   ''' <summary>
   ''' Builds a badge activity from one event; an event without PersonId or DoorId gives Nothing.
   ''' The door is matched to an exit reader first, which sets the direction zone_2 to zone_1, and
   ''' otherwise to an entry reader, zone_1 to zone_2. Unmatched users, readers or badges leave
   ''' those fields unset, but the activity is still returned.
   ''' </summary>
   Public Function MapActivityData(jsonObject As JObject, htUsers As Hashtable, htBadges As Hashtable, dtReaders As Data.DataTable) As ActivityData
      Dim activityData As ActivityData = Nothing
      If Not jsonObject Is Nothing Then
         activityData = New BadgeActivityData()
         If IsJsonContainsKey(jsonObject, "PersonId") AndAlso IsJsonContainsKey(jsonObject, "DoorId") Then
            Dim sPersonExternalId As String = CStr(jsonObject("PersonId"))

            If Not htUsers Is Nothing AndAlso htUsers.ContainsKey(GetExternalIDPrefix() & sPersonExternalId) Then
               Dim userData As New UserData
               userData = CType(htUsers(GetExternalIDPrefix() & sPersonExternalId), UserData)
               activityData.user_id = userData.id
               activityData.user_name = userData.last_name & ", " & userData.first_name
            End If

            'from dr_readers
            Dim sDoorExternalId As String = CStr(jsonObject("DoorId"))
            If Not dtReaders Is Nothing Then
               Dim filterSQL As String = "exitReader = '" & GetExternalIDPrefix() & sDoorExternalId & "'"
               Dim resultRows() As DataRow = dtReaders.Select(filterSQL)
               If resultRows.Length > 0 Then
                  activityData.reader_id = NullToInteger(resultRows(0).Item("exitReaderId"), -1)
                  activityData.reader_name = NullToString(resultRows(0).Item("exitReaderName"), "")
                  activityData.door_id = NullToInteger(resultRows(0).Item("doorId"), -1)

                  activityData.zone_start_id = NullToInteger(resultRows(0).Item("zone_2_id"), -1)
                  activityData.zone_end_id = NullToInteger(resultRows(0).Item("zone_1_id"), -1)

                  activityData.zone_start_name = NullToString(resultRows(0).Item("zone_2_name"), "")
                  activityData.zone_end_name = NullToString(resultRows(0).Item("zone_1_name"), "")
               Else
                  filterSQL = "entryReader = '" & GetExternalIDPrefix() & sDoorExternalId & "'"
                  resultRows = dtReaders.Select(filterSQL)
                  If resultRows.Length > 0 Then
                     activityData.reader_id = NullToInteger(resultRows(0).Item("entryReaderId"), -1)
                     activityData.reader_name = NullToString(resultRows(0).Item("entryReaderName"), "")
                     activityData.door_id = NullToInteger(resultRows(0).Item("doorId"), -1)
                     activityData.zone_start_id = NullToInteger(resultRows(0).Item("zone_1_id"), -1)
                     activityData.zone_end_id = NullToInteger(resultRows(0).Item("zone_2_id"), -1)
                     activityData.zone_start_name = NullToString(resultRows(0).Item("zone_1_name"), "")
                     activityData.zone_end_name = NullToString(resultRows(0).Item("zone_2_name"), "")

                  End If
               End If
            Else
               RaiseLoggedEvent("Cannot map reader!!", LOG_TYPE.VERBOSE)
            End If
            ' The badge lookup key is CardId:PersonId, so card 88 of person 501 gives 88:501, the
            ' same form MapBadgeData writes.
            Dim badgeExternalId As String = CStr(jsonObject("CardId")) & ":" & sPersonExternalId
            If Not htBadges Is Nothing AndAlso htBadges.ContainsKey(GetExternalIDPrefix() & badgeExternalId) Then
               Dim badgeData As New BadgeData
               badgeData = CType(htBadges(GetExternalIDPrefix() & badgeExternalId), BadgeData)
               activityData.badge_no = badgeData.badge_no
               activityData.badge_id = badgeData.id
            End If

            If IsJsonContainsKey(jsonObject, "ActivityDateTime") Then
               Dim activityDateTime As Object = jsonObject("ActivityDateTime")
               If Not String.IsNullOrEmpty(CStr(activityDateTime)) Then
                  Try
                     If TypeOf activityDateTime Is Date Then
                        ' Server-local time becomes UTC here, which is the form
                        ' GetActivitiesFromDM compares with its mark.
                        Dim dtactivityDateTime As Date = TimeZoneInfo.ConvertTimeToUtc(CDate(activityDateTime), m_serverTimezoneInfo)
                        activityData.timestamp = dtactivityDateTime
                     Else
                        Dim dtactivityDateTime As Date = TimeZoneInfo.ConvertTimeToUtc(Date.Parse(CStr(activityDateTime)), m_serverTimezoneInfo)
                        activityData.timestamp = dtactivityDateTime
                     End If

                  Catch ex As Exception
                     RaiseLoggedEvent("Error on mapping ActivityData - Timestamp parse error", LOG_TYPE.VERBOSE)
                  End Try
               End If
            End If

            ' external_id combines the badge key, the UTC ticks and the door id. A time that did
            ' not parse contributes the ticks of the default timestamp.
            activityData.external_id = badgeExternalId & "_" & activityData.timestamp.Ticks & "_" & sDoorExternalId
            ' Codes outside the three handled below keep the default entry_granted value.
            Dim ActivityTypeCode As String = CStr(jsonObject("ActivityTypeCode"))
            ''AccessGranted = 65
            ''InresponseToRequestToExit ''Rex 64, 48

            Select Case ActivityTypeCode
               Case "65"
                  activityData.entry_granted = True
               Case "64", "48"
                  activityData.entry_granted = False
               Case Else
                  'skip the unknown event type
            End Select
            Return activityData
         End If
         Return Nothing
      End If
      Return Nothing
   End Function
#End Region

#Region "Rest API Functions"

   ''' <summary>
   ''' Creates a new client on the base route with basic authentication for each request. With
   ''' m_bIgnoreSSLErrors set, the certificate callback returns the True from IgnoreSSL for every
   ''' certificate.
   ''' </summary>
   Private Function BuildRestClient() As IRestClient
      Dim restClient = New RestSharp.RestClient(BuildBaseAPIRoute())
      restClient.Authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator(m_sUserName, m_sPassword)

      If m_bIgnoreSSLErrors Then
         restClient.RemoteCertificateValidationCallback = Function(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) Me.IgnoreSSL()
      End If

      Return restClient

   End Function

   Function IgnoreSSL() As Boolean
      Return True
   End Function

   ''' <summary>
   ''' Builds the route from the scheme chosen by m_bUseSsl, then the host, then a colon and the
   ''' port unless the port is empty, then /api.
   ''' </summary>
   Private Function BuildBaseAPIRoute() As String
      Return IIf(m_bUseSsl, "https", "http") & "://" & m_sServerIP & IIf(String.IsNullOrEmpty(m_sServerPort), "", ":" & m_sServerPort) & "/api"
   End Function

   ''' <summary>
   ''' POSTs a JSON body and returns one of three shapes. It gives a JArray or JObject for a 200
   ''' with content; the HttpStatusCode itself for 201, for 404 and for every unsuccessful status;
   ''' and Nothing for a 200 without content or any other success code. On failure, sError gets the
   ''' response Message, the raw body for 409, or Empty Response Content.
   ''' </summary>
   Private Function PostGalaxyRestAPIData(sAPIRoute As String, sJsonBody As String, ByRef sError As String) As Object
      performDelay()
      RaiseLoggedEvent("sAPIPostRoute: " & sAPIRoute, LOG_TYPE.ACTIONS)
      ' The sign-on body holds the password, so only that route's body is kept out of the log.
      If sAPIRoute = "/user/signon" Then
         RaiseLoggedEvent("sAPIPostData: [credentials not logged]", LOG_TYPE.ACTIONS)
      Else
         RaiseLoggedEvent("sAPIPostData: " & sJsonBody, LOG_TYPE.ACTIONS)
      End If
      Dim stopWatch = New Stopwatch()
      stopWatch.Start()

      Dim restClient = CType(BuildRestClient(), RestClient)
      ' Redirects are not followed for POST, so a 3xx counts as unsuccessful and comes back as its
      ' status code.
      restClient.FollowRedirects = False

      Dim request As New RestRequest(sAPIRoute, Method.POST)
      request.AddHeader("Accept", "Application/json")

      ' Basic authentication is applied to the request directly, in addition to the client's own
      ' authenticator.
      Dim userSessionAuthenticator As New RestSharp.Authenticators.HttpBasicAuthenticator(m_sUserName, m_sPassword)
      userSessionAuthenticator.Authenticate(restClient, request)

      request.AddJsonBody(sJsonBody)

      If m_bOverlyVerboseAPIData Then
         RaiseLoggedEvent("API Query for " & sAPIRoute, LOG_TYPE.ACTIONS)
      End If
      Dim response As IRestResponse = restClient.Execute(request)

      If response.IsSuccessful Then
         If (m_bOverlyVerboseAPIData) Then
            RaiseLoggedEvent("Api Post Success in (" & stopWatch.ElapsedMilliseconds & "ms):" & vbCrLf & response.Content, LOG_TYPE.ACTIONS)
         End If
         If response.StatusCode = HttpStatusCode.OK Then
            ' A 200 body that parses to neither an array nor an object returns a bare Object.
            Dim jsonObj As Object = New Object
            If Not response.Content Is Nothing AndAlso Not String.IsNullOrEmpty(response.Content) Then
               Dim jsonToken As JToken = JToken.Parse(response.Content)
               If TypeOf jsonToken Is JArray Then
                  jsonObj = JArray.Parse(response.Content)
                  Console.WriteLine("Json Response : " & jsonObj.ToString())
               ElseIf TypeOf jsonToken Is JObject Then
                  jsonObj = JObject.Parse(response.Content)
                  Console.WriteLine("Json Response : " & jsonObj.ToString())
               End If
               Return jsonObj
            Else
               RaiseLoggedEvent("PostGalaxyRestAPIData StatusCode " & CStr(CInt(response.StatusCode)) & vbCrLf & response.Content, LOG_TYPE.ACTIONS)
               Return Nothing
            End If
         ElseIf response.StatusCode = HttpStatusCode.Created Then
            Return response.StatusCode
         ElseIf response.StatusCode = HttpStatusCode.NotFound Then
            RaiseLoggedEvent("StatusDescription: " & response.StatusDescription, LOG_TYPE.ERROR)
            Return response.StatusCode
         Else
            Return Nothing
         End If
      Else
         If Not response.Content Is Nothing AndAlso Not String.IsNullOrEmpty(response.Content) Then
            If response.StatusCode = HttpStatusCode.NotFound Then
               RaiseLoggedEvent("StatusDescription: " & response.StatusDescription, LOG_TYPE.ERROR)
               Return response.StatusCode
            Else
               Dim sMessage As String = response.StatusDescription
               If response.StatusCode = HttpStatusCode.Conflict Then
                  sMessage = response.Content
               Else
                  ' Other failure bodies must be JSON objects. A body that is not makes the parse
                  ' or the cast throw to the caller.
                  sMessage = CType(JToken.Parse(response.Content), JObject)("Message")
               End If

               RaiseLoggedEvent("PostGalaxyRestAPIError -  StatusCode : " & CStr(CInt(response.StatusCode)) & " -  Message : " & sMessage, LOG_TYPE.ERROR)
               sError = sMessage
            End If
         Else
            RaiseLoggedEvent("API Error : Empty Response Content", LOG_TYPE.ERROR)
            sError = "Empty Response Content"
         End If
         Return response.StatusCode
      End If

   End Function

   ''' <summary>
   ''' GETs a route with the given query parameters, each sent as its CStr text, so True is sent as
   ''' True and 500 as 500. Returns a JArray or JObject on success, or Nothing after logging on any
   ''' unsuccessful status. An empty success body makes JToken.Parse throw to the caller.
   ''' </summary>
   Private Function GetGalaxyRestAPIData(sAPIRoute As String, Optional queryParams As Dictionary(Of String, Object) = Nothing) As Object
      performDelay()
      If m_bOverlyVerboseAPIData Then
         RaiseLoggedEvent("API Query for " & sAPIRoute & vbCrLf, LOG_TYPE.ACTIONS)
      End If
      Dim stopWatch As Stopwatch = New Stopwatch()
      stopWatch.Start()

      Dim restClient = CType(BuildRestClient(), RestClient)
      ' Unlike the POST helper, GET follows redirects.
      restClient.FollowRedirects = True

      Dim request As New RestRequest(sAPIRoute, Method.GET)

      request.AddHeader("Accept", "Application/json")

      If Not queryParams Is Nothing Then
         Dim sbLog As New StringBuilder

         For Each keyValuePair As KeyValuePair(Of String, Object) In queryParams
            request.AddQueryParameter(keyValuePair.Key, CStr(keyValuePair.Value))
            sbLog.AppendLine(keyValuePair.Key & " : " & keyValuePair.Value.ToString())
         Next

         If m_bOverlyVerboseAPIData Then
            RaiseLoggedEvent("API Query Params for " & sAPIRoute & vbCrLf & sbLog.ToString(), LOG_TYPE.ACTIONS)
         End If
      End If

      Dim response As IRestResponse = restClient.Execute(request)

      If response.IsSuccessful Then
         If (m_bOverlyVerboseAPIData) Then
            RaiseLoggedEvent("Api Success in (" & stopWatch.ElapsedMilliseconds & "ms):" & vbCrLf & response.Content & vbCrLf, LOG_TYPE.ACTIONS)
         End If
         Dim jsonToken As JToken = JToken.Parse(response.Content)
         Dim jsonObj As Object = New Object
         If TypeOf jsonToken Is JArray Then
            jsonObj = JArray.Parse(response.Content)
         ElseIf TypeOf jsonToken Is JObject Then
            jsonObj = JObject.Parse(response.Content)
         End If
         Console.WriteLine("Json Response : " & jsonObj.ToString())
         Return jsonObj
      Else
         Dim sErr As String = "Error Getting API Data: " & response.StatusDescription & " : " & response.StatusDescription
         If Not String.IsNullOrEmpty(response.ErrorMessage) Then sErr &= vbCrLf & response.ErrorMessage
         If Not response.ErrorException Is Nothing Then sErr &= vbCrLf & GetExceptionText(response.ErrorException)
         RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
         Return Nothing
      End If

   End Function

   ''' <summary>
   ''' Maps cluster name to cluster id. A repeated name keeps only the last cluster. A failed call
   ''' gives Nothing, which fails the cluster steps.
   ''' </summary>
   Private Function getAllClusters() As Hashtable
      Dim apiParams As New Dictionary(Of String, Object)
      apiParams.Add("parameters.userTokenGuid", m_sTokenGuid)
      apiParams.Add("parameters.requestClusterListBy", "AllClusters")
      Dim jsonArray As JArray = CType(GetGalaxyRestAPIData("/cluster/get", apiParams), JArray)
      Dim oHash As New Hashtable
      If Not jsonArray Is Nothing Then
         For Each jobj As JObject In jsonArray
            Dim clusterid As String = CStr(jobj("ClusterId"))
            Dim clusterName As String = CStr(jobj("ClusterName"))

            ' Keys are the cluster names, which the per-cluster steps use as name prefixes. Values
            ' are the ids those steps send as loopClusterId.
            oHash(NullToString(clusterName, "")) = NullToString(clusterid, "")
         Next
      Else
         oHash = Nothing
      End If
      Return oHash
   End Function

   ''' <summary>
   ''' True only for a key that exists with a non-null value. A missing object, a missing key or a
   ''' JSON null all give False.
   ''' </summary>
   Private Function IsJsonContainsKey(jsonObject As JObject, key As String) As Boolean
      If Not jsonObject Is Nothing AndAlso jsonObject.ContainsKey(key) Then
         Dim jt As JToken = jsonObject(key)
         If jt.Type = JTokenType.Null Then
            Return False
         End If
         Return True
      End If
      Return False
   End Function

   ''' <summary>
   ''' True only for a JValue whose value has non-empty text. Other token types, such as objects,
   ''' and null values give False.
   ''' </summary>
   Private Function IsDateHasValue(dateObject As Object) As Boolean
      Try
         If Not dateObject Is Nothing AndAlso TypeOf dateObject Is JValue Then
            Dim jv As JValue = CType(dateObject, JValue)
            If jv Is Nothing OrElse jv.Value Is Nothing Then
               Return False
            ElseIf Not String.IsNullOrEmpty(jv.Value.ToString) Then
               Return True
            Else
               Return False
            End If
         End If
         Return False
      Catch ex As Exception
         Return False
      End Try

   End Function

   ''' <summary>
   ''' Builds the group key from LoopID and GroupNumber, so loop 4 and group 12 give 4:12, the same
   ''' form MapGroupData stores. It resolves the local group id and sets external_id to that key
   ''' plus the person id. The record is added unless one with the same external_id is already in
   ''' the list.
   ''' </summary>
   Private Sub groupUserAccessProfile(jObjectAccessGroup As JObject, personID As String, htGroups As Hashtable, ByRef gu As GroupUserData, ByRef lGroupUserData As List(Of GroupUserData))
      Dim bContains As Boolean = False
      Dim nGroupNumber As Integer = CInt(jObjectAccessGroup("GroupNumber"))
      Dim nLoopId As Integer = CInt(jObjectAccessGroup("LoopID"))

      Dim sGroupId = nLoopId.ToString() & ":" & nGroupNumber.ToString
      If Not htGroups Is Nothing AndAlso htGroups.ContainsKey(GetExternalIDPrefix() & sGroupId) Then
         gu.group_id = CInt(htGroups(GetExternalIDPrefix() & sGroupId))
      End If
      gu.external_id = sGroupId & ":" & personID
      If lGroupUserData.Count = 0 Then
         lGroupUserData.Add(gu)
      Else
         For Each lGroupUser As GroupUserData In lGroupUserData
            If lGroupUser.external_id = gu.external_id Then
               bContains = True
               Exit For
            End If
         Next
         If Not bContains Then
            lGroupUserData.Add(gu)
         End If
      End If
   End Sub

   ''' <summary>
   ''' Reads the bit string that HexStringToBinStr returns, one bit per 15 minutes from midnight,
   ''' and turns each run of 1 bits into an interval. For example, bits 0110 give 00:15 to 00:45:
   ''' the first 1 sets the start at 00:15, and the following 0 sets the end at 00:45. A run that
   ''' reaches the last bit ends one millisecond before the next slot, so 0011 gives 00:30 to
   ''' 00:59:59.999.
   ''' </summary>
   Private Function GetBounds(shexstring As String, sTimeZoneExternal As String) As List(Of TimezoneIntervalData)
      Dim lstTimeZoneInterval As New List(Of TimezoneIntervalData)
      Dim source As String = HexStringToBinStr(shexstring)
      Dim bEnd As Boolean = False
      Dim i As Integer = 0
      Dim count As Integer = 0
      Dim dtTime As New DateTime(1, 1, 1, 0, 0, 0)
      While (bEnd = False)
         count = count + 1
         Dim oTimeZoneInterval As New TimezoneIntervalData
         oTimeZoneInterval.external_id = shexstring & ":" & count & ":" & sTimeZoneExternal
         oTimeZoneInterval.external_data = shexstring
         oTimeZoneInterval.start_time = New DateTime(1, 1, 1, 0, 0, 0)
         oTimeZoneInterval.end_time = New DateTime(1, 1, 1, 0, 0, 0)
         Dim bBeginBound As Boolean = False
         Dim bAllNever As Boolean = True
         While i <= source.Count() - 1
            If source(i) = "1" Then
               If bBeginBound = False Then
                  bAllNever = False
                  bBeginBound = True
                  oTimeZoneInterval.start_time = dtTime
               End If
            ElseIf source(i) = "0" Then
               If bBeginBound = True Then
                  oTimeZoneInterval.end_time = dtTime
                  bBeginBound = False
                  ' Exit While leaves i on the 0 bit. The next pass starts there with no open
                  ' interval and moves on from it.
                  Exit While
               End If
            End If
            If i = source.Count() - 1 Then
               ''reach end
               bEnd = True
            End If

            dtTime = dtTime.AddMinutes(15)
            i = i + 1
         End While
         If bBeginBound = True Then
            oTimeZoneInterval.end_time = dtTime.AddMilliseconds(-1)
         End If

         If bAllNever = False Then
            lstTimeZoneInterval.Add(oTimeZoneInterval)
         End If
      End While
      Return lstTimeZoneInterval
   End Function

   ''' <summary>
   ''' Blocks the calling thread for the configured delay; both HTTP helpers call it before each
   ''' request.
   ''' </summary>
   Sub performDelay()

      System.Threading.Thread.Sleep(m_iApiDelayInMilliSeconds)

   End Sub

   ''' <summary>
   ''' Lists the person source fields offered for custom-field mapping: Data1 to Data50, Item1 to
   ''' Item10 and the four named fields, which are the keys SetUDFsForUser accepts. Other lists
   ''' offer no fields.
   ''' </summary>
   Public Overrides Function GetTableDataFields(iList As modDataManagerEnums.LISTS) As List(Of String)
      Select Case iList
         Case modDataManagerEnums.LISTS.USERS
            Dim lstFields As New List(Of String)
            For i = 1 To 50
               lstFields.Add("Data" & i)
            Next
            For i = 1 To 10
               lstFields.Add("Item" & i)
            Next
            'Known UDF's
            lstFields.Add("RecordType")
            lstFields.Add("BirthDate")
            lstFields.Add("Date1")
            lstFields.Add("Date2")
            Return lstFields
         Case Else
            Return New List(Of String)
      End Select
   End Function
#End Region

End Class
