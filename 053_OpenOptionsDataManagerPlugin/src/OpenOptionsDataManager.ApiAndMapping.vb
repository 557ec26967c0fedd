' Pulls sites, controllers, companies, areas, cardholders, credentials, schedules, doors, access
' levels, events and photos from the DNA Fusion Flex API and maps each record to the program's own
' data types; it also pushes locally created users to DNA Fusion and removes credentials that have
' no cardholder. ConnectToAPI stores the client in m_flex, and Flex() reconnects on demand
' whenever that field is Nothing. Fetch wraps most reads so that a failure is logged and returns
' Nothing instead of throwing. The mapping functions turn external ids into local row ids through
' LocalID, so a reference resolves only when the row it points to is already stored.
' GenericMultiThreadedGet shares m_lbd, m_iTotal and m_lstThreads with its workers.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Threading
Imports DataManagerBase
Imports OpenOptions.dnaFusion.Flex.Client
Imports OpenOptions.dnaFusion.Flex.V1
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Partial Public Class OpenOptionsDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' These are the signatures for the fetch, map and result callbacks; GenericMultiThreadedGet
    ''' receives the last two and hands its results to them.
    ''' </summary>
    Private Delegate Function GetDataDelegate() As List(Of Object)
    Private Delegate Function BaseDataDelegateMapData(o As Object) As BaseData
    Private Delegate Function BaseDataLookupTableDelegateMapData(o As Object, conn As DbConnection) As BaseData
    Private Delegate Sub DelegateRecordsUpdated(lst As List(Of BaseData))
    Private Delegate Sub DelegateRecordDeleted(lst As List(Of BaseData))

    ''' <summary>A worker of GenericMultiThreadedGet, numbered by the block of records it fetches.</summary>
    Private Class BackgroundWorkerWithID
        Inherits BackgroundWorker
        ''' <summary>
        ''' The block number is i \ iBlock, so with 100 ids per block, ids 200 to 299 go to worker
        ''' 2; the number appears only in the picture workers' error log.
        ''' </summary>
        Public ID As Integer
    End Class

    ''' <summary>
    ''' This is set only by a successful ConnectToAPI; while it stays Nothing, Flex() tries to
    ''' connect again.
    ''' </summary>
    Private m_flex As FlexV1Client = Nothing

#Region "API"
    ''' <summary>
    ''' Opens the API with the address and key and checks that the key may call every function in
    ''' m_NecessaryFunctions. On failure sMsg says why.
    ''' </summary>
    Public Function ConnectToAPI(ByRef sMsg As String) As Boolean
        Try
            Dim flex As New FlexV1Client(m_Address, m_APIKey)
            Dim lstAllowed = flex.RetrieveAllowedFunctions()
            ' If three functions are required and the key allows only two of them, one name ends
            ' up here, the connection is refused and m_flex keeps its earlier value.
            Dim lstMissing = m_NecessaryFunctions.Where(Function(s) Not lstAllowed.Contains(s)).ToList()
            If lstMissing.Count > 0 Then
                sMsg = "The API key may not call: " & String.Join(", ", lstMissing)
                Return False
            End If
            ' The client is stored only after the permission check passes, and it is stored twice:
            ' as m_flex for the reads and as m_EventReciever for GetDNAEvents.
            m_flex = flex
            m_EventReciever = flex
            sMsg = "Connected to " & m_Address
            Return True
        Catch ex As Exception
            ' GetBaseException reports the innermost error, which is usually the network or API
            ' error itself rather than a wrapper.
            sMsg = ex.GetBaseException().Message
            Return False
        End Try
    End Function

    Private Function Flex() As FlexV1Client
        Dim sMsg = ""
        ' The exception carries ConnectToAPI's message; Fetch logs it, and UploadCardHolders and
        ' DeleteCredentials catch it themselves.
        If m_flex Is Nothing AndAlso Not ConnectToAPI(sMsg) Then Throw New InvalidOperationException(sMsg)
        Return m_flex
    End Function

    ' Nothing (logged) when the API cannot be reached or the call fails.
    Private Function Fetch(Of T)(sWhat As String, f As Func(Of FlexV1Client, IEnumerable(Of T))) As List(Of T)
        Try
            ' ToList runs inside the Try so that errors raised later by deferred SelectMany
            ' queries or by .Result waits are caught and logged here as well.
            Return f(Flex()).ToList()
        Catch ex As Exception
            RaiseLoggedEvent("Failed to get " & sWhat & ": " & ex.GetBaseException().Message, LOG_TYPE.ERROR)
            ' Callers tell this Nothing apart from an empty list: FillSites and FillControllers
            ' keep their previous lists when they get Nothing.
            Return Nothing
        End Try
    End Function

    ''' <summary>The sites to pull: those of the "sites" setting, else every site.</summary>
    Public Sub FillSites()
        ' When a "sites" setting exists, the API is not asked and m_liSites is left exactly as it
        ' is.
        If m_htSettings.Contains("sites") Then Exit Sub
        Dim lst = Fetch("sites", Function(f) f.RetrieveSites().Select(Function(s) s.ID))
        If lst IsNot Nothing Then m_liSites = lst
    End Sub

    Public Sub FillControllers()
        ' If the site list is still empty after FillSites, the SelectMany below yields an empty
        ' controller list rather than Nothing.
        If m_liSites.Count = 0 Then FillSites()
        ' Controllers are requested for each site in turn, and each one becomes an ItemWithID with
        ' its name and ID.
        Dim lst = Fetch("controllers", Function(f) m_liSites.SelectMany(Function(i) f.RetrieveControllers(i)).Select(Function(c) New ItemWithID(c.Name, c.ID)))
        If lst IsNot Nothing Then m_liwiControllers = lst
    End Sub

    Private Function GetCompanies() As List(Of Object)
        Return Fetch("companies", Function(f) f.RetrieveCompanies().Cast(Of Object))
    End Function
    Private Function GetZones() As List(Of Object)
        Return Fetch("areas", Function(f) f.RetrieveAreas().Cast(Of Object))
    End Function
    Private Function GetDNAEvents() As List(Of Object)
        ' Calling Flex() inside Fetch connects first when needed, and connecting also sets
        ' m_EventReciever; the checkpoint sent here is the one MapEvents advances.
        Return Fetch("events", Function(f) m_EventReciever.RetrieveEventsAsync(m_iLastExternalEvent).Result.Cast(Of Object))
    End Function
    ''' <summary>A partial pull asks only for records changed since last_sync.</summary>
    Private Function GetUsers(bPartial As Boolean) As List(Of Object)
        ' Date.MinValue on a full pull asks for every cardholder; the search criteria and the
        ' active flag are passed on either kind of pull.
        Return Fetch("cardholders", Function(f) f.RetrieveCardholders(If(bPartial, m_dtlastSync, Date.MinValue), m_sUserSearchCriteria, m_bUseActive).Cast(Of Object))
    End Function
    Private Function GetCredentials(bPartial As Boolean) As List(Of Object)
        Return Fetch("credentials", Function(f) f.RetrieveCredentials(If(bPartial, m_dtlastSync, Date.MinValue)).Cast(Of Object))
    End Function
    Private Function GetTimeZones() As List(Of Object)
        Return Fetch("time schedules", Function(f) f.RetrieveTimeSchedules().Cast(Of Object))
    End Function
    Private Function GetDoors() As List(Of DNADoor)
        ' Each controller in m_liwiControllers gets its own FindDoorAsync call, waited on in turn,
        ' so FillControllers must run first; with no controllers the result is an empty list.
        Return Fetch("doors", Function(f) m_liwiControllers.SelectMany(Function(c) f.FindDoorAsync(CInt(c.ID)).Result))
    End Function
    Public Function GetAccessLevelGroups() As List(Of DNAAccessLevelGroup)
        Return Fetch("access level groups", Function(f) f.RetrieveAccessLevelGroupsAsync().Result)
    End Function
    Public Function GetAccessLevels() As List(Of DNAAccessLevel)
        Return Fetch("access levels", Function(f) m_liwiControllers.SelectMany(Function(c) f.RetrieveAccessLevelsAsync(CInt(c.ID)).Result))
    End Function

    ''' <summary>The schedule with its intervals, fetched once per schedule ID into htCache.</summary>
    Private Function GetTimeZoneInterval(ts As DNATimeSchedule, htCache As Hashtable) As DNATimeSchedule
        ' The caller owns htCache; each later request for the same schedule ID within one cache
        ' reuses the stored schedule instead of calling the API again.
        If Not htCache.ContainsKey(ts.ID) Then htCache(ts.ID) = Flex().RetrieveTimeSchedule(ts.ID)
        Return CType(htCache(ts.ID), DNATimeSchedule)
    End Function
    ' The hardware client is made on the first call and handed back through flexHardware. Failures throw.
    Private Function GetDoorsFromAccessLevel(iAccessLevel As Integer, iController As Integer, ByRef flexHardware As IFlexV1_Hardware_Async) As List(Of DNAAccessLevelMember)
        ' Because the parameter is ByRef, the caller's variable keeps the client and reuses it on
        ' later calls; Flex() throws when no connection can be made.
        If flexHardware Is Nothing Then flexHardware = Flex()
        Return flexHardware.RetrieveAccessLevelMembersAsync(iAccessLevel, iController).Result
    End Function
    Private Function GetAccessLevelMembersFromGroup(iGroupKey As Integer, ByRef flexHardware As IFlexV1_Hardware_Async) As List(Of DNAAccessLevel)
        If flexHardware Is Nothing Then flexHardware = Flex()
        Return flexHardware.RetrieveAccessLevelGroupMembersAsync(iGroupKey).Result
    End Function
    ' Nothing when the lookup fails, so that the caller keeps the user's stored assignments.
    Private Function GetAccessGroupsAssignedToCredential(iCredential As Integer, ByRef flexClient As IFlexV1) As List(Of DNAAccessLevelGroup)
        ' The fallback is m_flex itself and not Flex(), so no connection attempt is made here; if
        ' the call fails for any reason, Fetch logs it and returns Nothing.
        If flexClient Is Nothing Then flexClient = m_flex
        ' VB lambdas cannot capture ByRef parameters, so the client is copied into a local
        ' variable first.
        Dim c = flexClient
        Return Fetch("access level groups of credential " & iCredential, Function(f) c.RetrieveCredentialAccessLevelGroups(iCredential))
    End Function
    Private Function GetAccessLevelsAssignedToCredential(iCredential As Integer, ByRef flexClient As IFlexV1) As List(Of DNACardAccessLevel)
        If flexClient Is Nothing Then flexClient = m_flex
        Dim c = flexClient
        Return Fetch("access levels of credential " & iCredential, Function(f) c.RetrieveCredentialAccessLevels(iCredential))
    End Function

    ''' <summary>Adds the program's own users (no external_id) and their badges to DNA Fusion.</summary>
    Public Function UploadCardHolders(ByRef sErr As String) As Boolean
        Try
            ' Rows with no external_id and no deleted_at are the users created in this program
            ' rather than imported from DNA Fusion.
            Dim dtUsers = g_dbConn.GetDataTableBySQL("SELECT id, first_name, mi, last_name, email, active FROM users WHERE external_id IS NULL AND deleted_at IS NULL", Nothing, Nothing, sErr)
            ' Nothing means the query failed, and sErr already holds the reason from
            ' GetDataTableBySQL.
            If dtUsers Is Nothing Then Return False
            For Each dr As DataRow In dtUsers.Rows
                ' AddCardholder returns the new cardholder's ID, and that ID links the badges
                ' added below; null names and email are sent as empty text.
                Dim iHolder = Flex().AddCardholder(New DNACardholder With {.FirstName = NullToString(dr("first_name"), ""), .MiddleName = NullToString(dr("mi"), ""),
                                                   .LastName = NullToString(dr("last_name"), ""), .Email = NullToString(dr("email"), ""), .Active = NullToBoolean(dr("active"))})
                Dim dtBadges = g_dbConn.GetDataTableBySQL("SELECT badge_no FROM badges WHERE deleted_at IS NULL AND user_id = @id", {g_dbConn.NewDbParameter("id", DbType.Int32, dr("id"))}, Nothing, Nothing, sErr)
                For Each drBadge As DataRow In dtBadges.Rows
                    ' Each badge that has not been deleted becomes one credential carrying its
                    ' badge number.
                    Flex().AddCredential(New DNACredential With {.CardholderID = iHolder, .CardNumber = NullToString(drBadge("badge_no"), "")})
                Next
            Next
            ' Any exception stops the loop; cardholders and credentials already added stay in DNA
            ' Fusion.
            RaiseLoggedEvent("Uploaded " & dtUsers.Rows.Count & " cardholders to Open Options", LOG_TYPE.INFORMATION)
            Return True
        Catch ex As Exception
            sErr = ex.GetBaseException().Message
            RaiseLoggedEvent("Failed to upload cardholders: " & sErr, LOG_TYPE.ERROR)
            Return False
        End Try
    End Function

    ''' <summary>Deletes the DNA Fusion credentials whose cardholder no longer exists.</summary>
    Public Function DeleteCredentials(ByRef sErr As String) As Boolean
        Try
            ' Date.MinValue with empty criteria and False asks for all cardholders; the HashSet
            ' makes each membership check below a single lookup.
            Dim hsHolders = New HashSet(Of Integer)(Flex().RetrieveCardholders(Date.MinValue, "", False).Select(Function(c) c.ID))
            Dim lstOrphans = Flex().RetrieveCredentials(Date.MinValue).Where(Function(c) Not hsHolders.Contains(c.CardholderID)).ToList()
            For Each cr In lstOrphans
                ' Credentials are deleted one at a time, so a failure partway through leaves the
                ' earlier ones deleted.
                Flex().DeleteCredential(cr.ID)
            Next
            RaiseLoggedEvent("Deleted " & lstOrphans.Count & " credentials without a cardholder", LOG_TYPE.INFORMATION)
            Return True
        Catch ex As Exception
            sErr = ex.GetBaseException().Message
            RaiseLoggedEvent("Failed to delete credentials: " & sErr, LOG_TYPE.ERROR)
            Return False
        End Try
    End Function
#End Region

#Region "Mapping"
    Private Function LocalID(oExternalID As Object, sTable As String, conn As DbConnection) As Integer
        ' Stored external ids carry the prefix, so cardholder 42 is looked up as
        ' GetExternalIDPrefix() & "42" in the external_id column of sTable; callers treat any
        ' result below 1 as not found.
        Return g_dbConn.GetIDFromField(GetExternalIDPrefix() & CStr(oExternalID), sTable, "external_id", -1, False, conn)
    End Function

    Private Function MapCompanies(o As Object) As BaseData
        Dim c As DNACompany = o
        Return New CompanyData With {.external_id = c.ID, .name = c.Name}
    End Function
    Private Function MapZone(o As Object) As BaseData
        Dim a As DNAArea = o
        Return New ZoneData With {.external_id = a.ID, .name = a.Name}
    End Function
    ''' <summary>Each hardware door is a reader, keyed "DoorID_Controller".</summary>
    Private Function MapReader(door As DNADoor) As BaseData
        ' Door 3 on controller 7 becomes reader "3_7", with the controller also kept in
        ' external_data.
        Return New ReaderData With {.external_id = door.DoorID & "_" & door.Controller, .name = door.Name, .external_data = door.Controller}
    End Function
    ''' <summary>An unpaired reader is a door of its own: entering through it moves from its exit area to its entry area.</summary>
    Private Function MapDoor(door As DNADoor, conn As DbConnection) As BaseData
        ' The entry reader is found under the same "DoorID_Controller" key, so readers must be
        ' stored before doors. Zone 1 is the exit area and zone 2 the entry area, which is the
        ' order MapUserLastZone relies on.
        Return New DoorData With {.external_id = door.DoorID & "_" & door.Controller, .name = door.Name, .external_data = door.Controller,
            .external_entry_reader_id = LocalID(door.DoorID & "_" & door.Controller, "readers", conn),
            .zone_1_id = LocalID(door.ExitArea, "zones", conn), .zone_2_id = LocalID(door.EntryArea, "zones", conn)}
    End Function
    ''' <summary>A reader pair is one door: the reader listed first is its entry side, the other its exit side.</summary>
    Private Function MapDoor(door As DNADoor, entryDoor As DNADoor, conn As DbConnection) As BaseData
        ' The entry reader and both zones come from entryDoor's own mapping.
        Dim d As DoorData = MapDoor(entryDoor, conn)
        ' Entry door 3 paired with door 4 on controller 7 gives "3_4_7"; the controller in the key
        ' is the one of door, not of entryDoor.
        d.external_id = entryDoor.DoorID & "_" & door.DoorID & "_" & door.Controller
        d.name = entryDoor.Name & " / " & door.Name
        d.external_exit_reader_id = LocalID(door.DoorID & "_" & door.Controller, "readers", conn)
        Return d
    End Function
    ''' <summary>Custom texts go to the UDFs the CustomFields setting maps them to ("Name (UDFn)").</summary>
    Private Function MapUser(o As Object, conn As DbConnection) As BaseData
        Dim ch As DNACardholder = o
        Dim u As New UserData With {.external_id = ch.ID, .first_name = ch.FirstName, .mi = ch.MiddleName, .last_name = ch.LastName, .email = ch.Email,
            .active = ch.Active, .company_id = LocalID(ch.CompanyID, "companies", conn), .htCustomFields = New Hashtable}
        For Each de As DictionaryEntry In m_htCustomFields
            ' m_htCustomFields maps a custom text name to its setting text, and ParseUDFText
            ' reduces that text to the UDF number.
            Dim sUDF = ParseUDFText(CStr(de.Value))
            ' Names the cardholder lacks, and settings that do not give a numeric UDF, are
            ' skipped; a value of "3" stores the text under key 3.
            If ch.CustomText.ContainsKey(CStr(de.Key)) AndAlso IsNumeric(sUDF) Then u.htCustomFields(CInt(sUDF)) = ch.CustomText(CStr(de.Key))
        Next
        Return u
    End Function
    Private Function MapCredentials(o As Object, conn As DbConnection) As BaseData
        Dim cr As DNACredential = o
        Dim iUser = LocalID(cr.CardholderID, "users", conn)
        ' A credential whose cardholder is not stored locally yields Nothing, so no badge is made
        ' for it.
        If iUser < 1 Then Return Nothing
        ' Active credentials get no invalid reason; inactive ones are marked "Inactive".
        Return New BadgeData With {.external_id = cr.ID, .badge_no = cr.CardNumber, .user_id = iUser, .invalid = If(cr.Active, Nothing, "Inactive")}
    End Function
    Private Function MapTimeZones(o As Object, ByRef sName As String) As BaseData
        Dim ts As DNATimeSchedule = o
        ' The name is handed back to the caller through the ByRef parameter as well as being
        ' stored on the record.
        sName = ts.Name
        Return New TimezoneData With {.external_id = ts.ID, .name = ts.Name}
    End Function
    Private Function MapTimeZoneIntervals(ts As DNATimeSchedule, conn As DbConnection) As List(Of BaseData)
        Dim lst As New List(Of BaseData)
        ' The timezone must already be stored for its intervals to link to it.
        Dim iTimezone = LocalID(ts.ID, "timezones", conn)
        ' When Intervals is Nothing, the count falls back to 0 and the loop runs from 0 to -1,
        ' which is not at all.
        For i = 0 To If(ts.Intervals?.Count, 0) - 1
            Dim ti = ts.Intervals(i)
            Dim d = ti.Days
            ' The ids come from the position in the list (the second interval of schedule 5 is
            ' "5_1"). Times such as "08:30" become 1970-01-01 08:30, and TimeSpan.Parse throws on
            ' text it cannot read, which ends the whole method.
            lst.Add(New TimezoneIntervalData With {.external_id = ts.ID & "_" & i, .timezone_id = iTimezone,
                .start_time = #1970-01-01#.Add(TimeSpan.Parse(ti.StartTime)), .end_time = #1970-01-01#.Add(TimeSpan.Parse(ti.EndTime)),
                .sunday = d.Contains(DayOfWeek.Sunday), .monday = d.Contains(DayOfWeek.Monday), .tuesday = d.Contains(DayOfWeek.Tuesday),
                .wednesday = d.Contains(DayOfWeek.Wednesday), .thursday = d.Contains(DayOfWeek.Thursday), .friday = d.Contains(DayOfWeek.Friday),
                .saturday = d.Contains(DayOfWeek.Saturday)})
        Next
        Return lst
    End Function
    ''' <summary>Groups are keyed as the setup form lists them: "g:UniqueKey" and "ID:Controller" (level number in external_data_2).</summary>
    Private Function MapGroups(g As DNAAccessLevelGroup) As GroupData
        ' Group keys start with "g:", and external_data marks the record as a group so that it can
        ' be told apart from a level.
        Return New GroupData With {.external_id = "g:" & g.UniqueKey, .external_data = "group", .name = g.Name}
    End Function
    Private Function MapGroups(al As DNAAccessLevel) As GroupData
        ' Level 12 on controller 7 gets the key "12:7"; MapGroupsUsers builds the same keys, which
        ' is how user links find these groups.
        Return New GroupData With {.external_id = al.ID & ":" & al.Controller, .external_data = "level", .external_data_2 = al.AccessLevel, .name = al.Description}
    End Function
    Private Function MapGroupsReaders(m As DNAAccessLevelMember, iAccessLevelID As Integer, iGroupID As Integer, conn As DbConnection) As GroupReaderData
        Dim iReader = LocalID(m.DoorID & "_" & m.Controller, "readers", conn)
        ' A member door whose reader is not stored yields Nothing.
        If iReader < 1 Then Return Nothing
        ' Group 9, level 12, door 3 on controller 7 gives "9_12_3_7", so the same door reached
        ' through two levels gets two separate links.
        Return New GroupReaderData With {.external_id = iGroupID & "_" & iAccessLevelID & "_" & m.DoorID & "_" & m.Controller, .group_id = iGroupID,
            .reader_id = iReader, .timezone_id = LocalID(m.TimeSchedule, "timezones", conn)}
    End Function
    Private Function MapGroupsUsers(g As DNAAccessLevelGroup, iUserID As Integer, conn As DbConnection) As GroupUserData
        Return MapGroupUser("g:" & g.UniqueKey, iUserID, conn)
    End Function
    Private Function MapGroupsUsers(al As DNACardAccessLevel, iUserID As Integer, conn As DbConnection) As GroupUserData
        Return MapGroupUser(al.ID & ":" & al.Controller, iUserID, conn)
    End Function
    ' Nothing for a group not pulled (see GroupIds).
    Private Function MapGroupUser(sGroup As String, iUserID As Integer, conn As DbConnection) As GroupUserData
        Dim iGroup = LocalID(sGroup, "groups", conn)
        If iGroup < 1 Then Return Nothing
        ' Level key "12:7" for user 55 gives "12:7_55".
        Return New GroupUserData With {.external_id = sGroup & "_" & iUserID, .group_id = iGroup, .user_id = iUserID}
    End Function
    ''' <summary>The user's stored group links that lstCurrent no longer holds.</summary>
    Private Function GetDeletedGroupsUserRecords(lstCurrent As List(Of BaseData), iUserID As Integer, conn As DbConnection) As List(Of BaseData)
        ' The prefix is added here because the stored external_ids carry it and lstCurrent's do
        ' not.
        Dim hs = New HashSet(Of String)(lstCurrent.Select(Function(b) GetExternalIDPrefix() & b.external_id))
        Dim dt = g_dbConn.GetDataTableBySQL("SELECT external_id FROM groups_users WHERE deleted_at IS NULL AND external_id IS NOT NULL AND user_id = @id",
                                            {g_dbConn.NewDbParameter("id", DbType.Int32, iUserID)}, conn, Nothing, "")
        ' The records returned keep the stored, prefixed id; an empty lstCurrent returns every
        ' stored link the user has.
        Return dt.Rows.Cast(Of DataRow)().Where(Function(r) Not hs.Contains(CStr(r(0)))).Select(Function(r) New BaseData With {.external_id = CStr(r(0))}).ToList()
    End Function
    ''' <summary>A granted access event places the cardholder in the zone its door side leads into.</summary>
    Private Function MapUserLastZone(o As Object, conn As DbConnection) As UserLastZoneData
        Dim ev As DNAFusionEvent = o
        ' Denied events never move anyone into a zone.
        If Not ev.Granted Then Return Nothing
        Dim iReader = LocalID(ev.DoorID & "_" & ev.Controller, "readers", conn)
        ' If the reader belongs to several doors, only the first row returned is used.
        Dim dt = g_dbConn.GetDataTableBySQL("SELECT zone_1_id, zone_2_id, external_entry_reader_id FROM doors WHERE deleted_at IS NULL AND (external_entry_reader_id = @r OR external_exit_reader_id = @r)",
                                            {g_dbConn.NewDbParameter("r", DbType.Int32, iReader)}, conn, Nothing, "")
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return Nothing
        Dim dr = dt.Rows(0)
        ' A reader on the entry side leads into zone 2 and any other into zone 1: with entry
        ' reader 20 and exit reader 21, an event at reader 21 gives zone_1_id. A null entry reader
        ' becomes -1 and so never matches.
        Dim iZone = NullToInteger(If(NullToInteger(dr("external_entry_reader_id"), -1) = iReader, dr("zone_2_id"), dr("zone_1_id")), -1)
        If iZone < 1 Then Return Nothing
        ' Unlike the other mappers, this one adds the prefix to the id itself; both timestamps are
        ' converted to UTC.
        Return New UserLastZoneData With {.external_id = GetExternalIDPrefix() & ev.CardholderID, .current_zone_id = iZone, .last_seen_reader_id = iReader,
            .current_zone_timestamp = ev.EventTime.ToUniversalTime(), .last_seen_timestamp = ev.EventTime.ToUniversalTime()}
    End Function
    ' Moves the last_event checkpoint past every event read.
    Private Function MapEvents(o As Object, conn As DbConnection) As BaseData
        ' The checkpoint rises even for events that MapUserLastZone drops, so the next
        ' GetDNAEvents call sends the highest ID read so far.
        m_iLastExternalEvent = Math.Max(m_iLastExternalEvent, CType(o, DNAFusionEvent).ID)
        Return MapUserLastZone(o, conn)
    End Function
#End Region

#Region "Pictures"
    ''' <summary>
    ''' Splits the external ids sSQL selects into blocks of RecordsPerThread, fetches each block on its own worker and
    ''' raises what they found; users of those ids that came back without a photo lose their stored picture.
    ''' </summary>
    Private Function GenericMultiThreadedGet(sSQL As String, doWork As DoWorkEventHandler, sTable As String, updated As DelegateRecordsUpdated, deleted As DelegateRecordDeleted, timer As Stopwatch) As Integer
        ' The query must return an external_id column, and its values are the ids handed to the
        ' workers.
        Dim dt = g_dbConn.GetDataTableBySQL(sSQL, Nothing, Nothing, "")
        ' If the query fails, nothing is fetched and nothing is deleted.
        If dt Is Nothing Then Return 0
        Dim lstIDs = dt.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("external_id"))).Distinct().ToList()
        ' The counter and the shared result list are reset before any worker starts, because the
        ' workers only ever add to them.
        m_iTotal = 0
        SyncLock m_olbd
            m_lbd.Clear()
        End SyncLock
        ' This keeps the step at least 1 even when the setting is 0, so the loop cannot stall. For
        ' example, 230 ids in blocks of 100 start workers 0, 1 and 2 with 100, 100 and 30 ids.
        Dim iBlock = Math.Max(1, m_iRecordsPerThread)
        SyncLock m_olstThreads
            m_lstThreads.Clear()
            For i = 0 To lstIDs.Count - 1 Step iBlock
                Dim bw As New BackgroundWorkerWithID With {.ID = i \ iBlock}
                AddHandler bw.DoWork, doWork
                m_lstThreads.Add(bw)
                ' Each worker receives its own list holding its block of ids.
                bw.RunWorkerAsync(lstIDs.Skip(i).Take(iBlock).ToList())
            Next
        End SyncLock
        ' The caller is blocked, checking every 100 ms, until no worker is busy any more.
        Do While m_lstThreads.Any(Function(b) b.IsBusy)
            Thread.Sleep(100)
        Loop
        RaiseLoggedEvent("Downloaded " & m_iTotal & " " & sTable & " " & timer.ElapsedMilliseconds & " Milliseconds elapsed", LOG_TYPE.DEBUG)
        Dim hsFound = New HashSet(Of String)(m_lbd.Select(Function(b) b.external_id))
        ' Only ids that were requested count as gone; stored rows outside lstIDs are left alone.
        Dim lstGone = g_dbConn.GetDataTableBySQL("SELECT external_id FROM " & sTable & " WHERE deleted_at IS NULL AND external_id IS NOT NULL", Nothing, Nothing, "").Rows.Cast(Of DataRow)().
            Select(Function(r) CStr(r(0))).Where(Function(s) lstIDs.Contains(s) AndAlso Not hsFound.Contains(s)).Select(Function(s) New BaseData With {.external_id = s}).ToList()
        ' Deletions are handed on before updates, and each callback is called only when it has
        ' records to pass.
        If lstGone.Count > 0 Then deleted(lstGone)
        If m_lbd.Count > 0 Then updated(m_lbd.ToList())
        Return m_iTotal
    End Function

    ' e.Argument: the block of cardholder ids; each photo found is kept as a picture of that id.
    Private Sub bw_DoWorkPictures(sender As Object, e As DoWorkEventArgs)
        ' The ids carry the prefix, which RemoveDMPrefix strips before CInt; an id that is not
        ' numeric throws and is logged like any other failure.
        For Each sID As String In CType(e.Argument, List(Of String))
            Try
                Dim ba = Flex().RetrieveCardholderPhoto(CInt(RemoveDMPrefix(sID)))
                ' Nothing here means the cardholder has no photo, so no record is added for that
                ' id.
                If ba IsNot Nothing Then
                    ' The workers run at the same time, so each addition to the shared list is
                    ' locked.
                    SyncLock m_olbd
                        m_lbd.Add(New PictureData With {.external_id = sID, .picture = ba})
                    End SyncLock
                End If
                ' The counter grows for each id whose request did not throw, including ids that
                ' have no photo.
                Interlocked.Increment(m_iTotal)
            Catch ex As Exception
                RaiseLoggedEvent("Failed to get picture of cardholder " & sID & " (worker " & CType(sender, BackgroundWorkerWithID).ID & "): " & ex.GetBaseException().Message, LOG_TYPE.ERROR)
            End Try
        Next
    End Sub
#End Region

End Class
