' Bridges a remote access-control service, reached through the ACTPublicAPI WCF client, and the
' local database. It reads groups, time zones, doors, readers, users, badges, photos, logs and
' occupancy from the service and raises them as BaseData updates and removals through the base
' data manager. Every remote call uses the shared connection that createProxy builds, so GetStatus
' or RegisterLogEvents must have opened it before the paged get* helpers run. Partial sync runs
' groups, time zones, doors and readers, then group-reader links, passing lists from step to step;
' full sync adds users, badges and pictures. Activities are polled per door, pushed to OnLogEvents
' or replayed from the message queue, and all of them pass through getActivities and MapActivity,
' which convert server times with tz and advance m_dtLastActivity. Local activities go the other
' way, through SendXPressEntryActivitiesToDM and AddActivity, as manual logins or logouts.
Imports IxsaNex.ACTPublicAPI
Imports System.Data.Common
Imports System.ServiceModel
Imports System.Windows.Forms
Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Namespace Global.IxsaNex
''' <summary>
''' Data manager for the service and also its WCF callback target. With UseSynchronizationContext
''' set to False, OnLogEvents and OnStatusChangeEvents run on WCF's own threads instead of being
''' marshalled to a UI thread, so they must not touch form controls directly.
''' </summary>
<CallbackBehavior(UseSynchronizationContext:=False)>
Public Class ZenbebexActProDataManager
    Inherits cBaseDataManager
    Implements ACTPublicAPI.IActEnterprisePublicAPI_ExtCallback

    ''' <summary>
    ''' Set only by RegisterLogEvents after RegisterForLogEvents is sent, and cleared only by
    ''' UnRegisterLogEvents. It keeps the registration from being sent twice.
    ''' </summary>
    Private m_bRegisteredForEvents As Boolean = False

    ''' <summary>
    ''' Latest activity time seen so far. It stays at DateTime.MinValue until SetSettings or
    ''' getActivities fills it, and GetSettings and GetActivitiesFromDM both treat that value as
    ''' unset.
    ''' </summary>
    Private m_dtLastActivity As DateTime
    ''' <summary>
    ''' Look-back window, in hours, for GetActivitiesFromDM. It stays 0 unless the
    ''' activity_download_hours setting is present.
    ''' </summary>
    Private m_activity_hrs As Integer
    ''' <summary>
    ''' Time zone id for the server's local clock. SetSettings resolves it into tz, and that zone
    ''' turns every server timestamp into UTC.
    ''' </summary>
    Private m_timezoneinfo As String = "Pacific Standard Time"
    ''' <summary>
    ''' Page size that the paged get* helpers pass to the service. SetSettings turns a null setting
    ''' into -1.
    ''' </summary>
    Private m_pagesize As Integer = 100
    Private m_serverIP As String = "localhost"
    Private m_servicePort As String = "8004"
    ''' <summary>
    ''' Zone ids and names placed on manual login and logout activities by MapActivity. The ids stay
    ''' -1 and the names empty until the manual_login/logout settings supply them.
    ''' </summary>
    Private m_login_zone As Integer = -1
    Private m_logout_zone As Integer = -1
    Private m_login_zone_name As String = ""
    Private m_logout_zone_name As String = ""
    Private tz As TimeZoneInfo

    ''' <summary>
    ''' Event codes that MapActivity resolves against a door's exit reader, with the door's zones
    ''' reversed. Every other mapped event uses the entry reader.
    ''' </summary>
    Private m_exit_events() As ZenbebexEventType = {ZenbebexEventType.EXIT_DENIED,
        ZenbebexEventType.EXIT_GRANTED,
        ZenbebexEventType.EXIT_DENIED_INTERNAL_DOOR,
        ZenbebexEventType.EXIT_DENIED_TWIN_USER_MODE,
        ZenbebexEventType.MANUALLY_LOGGED_OUT,
        ZenbebexEventType.ANTIPASSBACK_OUT}

    ''' <summary>
    ''' Codes that MapActivity maps to a granted activity. This list is checked first, so a code in
    ''' it is never treated as denied.
    ''' </summary>
    Private m_AccessGranted_events() As ZenbebexEventType = {ZenbebexEventType.ACCESS_GRANTED,
            ZenbebexEventType.EXIT_GRANTED,
            ZenbebexEventType.MANUALLY_LOGGED_OUT,
            ZenbebexEventType.MANUALLY_LOGGED_IN}

    ''' <summary>
    ''' Codes that MapActivity maps to a plain "Access Denied" note. This list is checked before
    ''' m_AccessDeniedDesc_events, so CARD_INVALID, which is in both, gets the plain note.
    ''' </summary>
    Private m_AccessDenied_events() As ZenbebexEventType = {ZenbebexEventType.ACCESS_DENIED,
        ZenbebexEventType.EXIT_DENIED,
        ZenbebexEventType.ACCESS_DENIED_INTERNAL_DOOR,
        ZenbebexEventType.ACCESS_DENIED_TWIN_USER_MODE,
        ZenbebexEventType.ACCESS_DENIED_USER_SUSPENDED,
        ZenbebexEventType.ACCESS_DENIED_AREA_FULL,
        ZenbebexEventType.ACCESS_DENIED_AREA_FULL_FOR_USER_GROUP,
        ZenbebexEventType.EXIT_DENIED,
        ZenbebexEventType.EXIT_DENIED_INTERNAL_DOOR,
        ZenbebexEventType.EXIT_DENIED_TWIN_USER_MODE,
        ZenbebexEventType.CARD_INVALID}

    ''' <summary>
    ''' Denied codes whose note also carries the service's DisplayEventDescription. A code reaches
    ''' this list only when it is in neither of the two lists before it.
    ''' </summary>
    Private m_AccessDeniedDesc_events() As ZenbebexEventType = {ZenbebexEventType.ANTIPASSBACK,
        ZenbebexEventType.CARD_INVALID,
        ZenbebexEventType.ANTIPASSBACK_IN,
        ZenbebexEventType.ANTIPASSBACK_OUT,
        ZenbebexEventType.CARD_INVALID,
        ZenbebexEventType.OUT_OF_TIMEZONE,
        ZenbebexEventType.UNRECOGNIZED_CARD}

    ''' <summary>
    ''' Holds the full_import setting. It stays "DEFAULT" until SetSettings finds that key.
    ''' </summary>
    Private m_sFullImportName As String = "DEFAULT"
    Private m_sPartialImportName As String = ""
    Private m_sActivityImportName As String = ""

    ''' <summary>
    ''' Identifies this manager to the base framework as the ZENBEBEXACTPRO type.
    ''' </summary>
    Public Overrides Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE
        Return modDataManagerEnums.DATAMANAGER_TYPE.ZENBEBEXACTPRO
    End Function

    ''' <summary>
    ''' Numeric event codes from the Event field of LogValueExt. MapActivity casts that field to
    ''' this enum only to test membership in the lists above, so a code missing here still casts but
    ''' matches no list.
    ''' </summary>
    Private Enum ZenbebexEventType
        ACCESS_GRANTED = 50
        ACCESS_DENIED = 51
        EXIT_GRANTED = 52
        EXIT_DENIED = 53
        UNRECOGNIZED_CARD = 55
        OUT_OF_TIMEZONE = 56
        ANTIPASSBACK = 69
        MANUALLY_LOGGED_IN = 70
        MANUALLY_LOGGED_OUT = 71
        CARD_INVALID = 77
        ANTIPASSBACK_IN = 79
        ANTIPASSBACK_OUT = 80
        ACCESS_DENIED_TWIN_USER_MODE = 89
        EXIT_DENIED_TWIN_USER_MODE = 90
        ACCESS_DENIED_AREA_FULL = 93
        ACCESS_DENIED_AREA_FULL_FOR_USER_GROUP = 94
        ACCESS_DENIED_INTERNAL_DOOR = 105
        EXIT_DENIED_INTERNAL_DOOR = 106
        ACCESS_DENIED_USER_SUSPENDED = 205
    End Enum

    ''' <summary>
    ''' Copies the in-memory last activity time into the settings under last_event_time before
    ''' returning them. While the time is still DateTime.MinValue the key is left alone.
    ''' </summary>
    Public Overrides Function GetSettings() As Hashtable
        If (m_dtLastActivity > Convert.ToDateTime("1/1/0001")) Then
            m_htSettings("last_event_time") = m_dtLastActivity
        End If
        Return m_htSettings
    End Function

    ''' <summary>
    ''' Runs the base SetSettings first, then overrides each local field only when its key exists.
    ''' An absent key keeps the field default, while a present but null value becomes -1 or an empty
    ''' string through the NullTo* helpers. serviceport is converted to an integer and stored back
    ''' as a string, so a null port becomes "-1" in the endpoint URI.
    ''' </summary>
    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As cDb)
        MyBase.SetSettings(ht, dbConn)

        If ht.Contains("full_import") Then
            m_sFullImportName = ht("full_import")
        End If
        If ht.Contains("activity_download_hours") Then
            m_activity_hrs = Convert.ToInt32(ht("activity_download_hours"))
        End If
        If ht.Contains("last_activity") Then
            m_dtLastActivity = NullToDate(ht("last_activity"))
        End If
        If ht.Contains("pagesize") Then
            m_pagesize = modGeneral.NullToInteger(ht("pagesize"), -1)
        End If
        If ht.Contains("serverip") Then
            m_serverIP = NullToString(ht("serverip"), "")
        End If
        If ht.Contains("serviceport") Then
            m_servicePort = modGeneral.NullToInteger(ht("serviceport"), -1)
        End If
        If ht.Contains("timezoneinfo") Then
            m_timezoneinfo = NullToString(ht("timezoneinfo"), "")
        End If
        If ht.Contains("manual_login_zone") Then
            m_login_zone = NullToInteger(ht("manual_login_zone"), -1)
        End If
        If ht.Contains("manual_logout_zone") Then
            m_logout_zone = NullToInteger(ht("manual_logout_zone"), -1)
        End If
        If ht.Contains("manual_login_zone_name") Then
            m_login_zone_name = NullToString(ht("manual_login_zone_name"), "")
        End If
        If ht.Contains("manual_logout_zone_name") Then
            m_logout_zone_name = NullToString(ht("manual_logout_zone_name"), "")
        End If
        ' tz drives every server-to-UTC conversion in activities and occupancy, so it must be set
        ' before either runs. A Windows or IANA id is taken on any system; an unknown one throws here.
        tz = TimeZoneConverter.TZConvert.GetTimeZoneInfo(m_timezoneinfo)
    End Sub

    ''' <summary>
    ''' Opens the setup form over the live settings hashtable and returns the form's result, so
    ''' edits made there land in m_htSettings itself.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As DialogResult
        Dim f As New frmZenbebexActProDataManager
        Return f.ShowDataSetup(Me.m_htSettings, g_dbConn)
    End Function

    ''' <summary>
    ''' Replays activities that were queued as a serialized LogValueExt array. A result that does
    ''' not deserialize returns False with sErr set. Otherwise, door rows that have an external_id
    ''' are keyed by that id for MapActivity, the array goes through getActivities as an event
    ''' batch, and True is returned whatever getActivities reports.
    ''' </summary>
    Public Overrides Function ProcessMessageQueueSoftwareEventList(obj As Object, ByRef lstOut As List(Of BaseData), conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        ' deserialize obj back to LogEvents
        RaiseLoggedEvent("ProcessMessageQueueSoftwareEventList", LOG_TYPE.ACTIONS)
        ' Keyed by the prefixed external_id exactly as stored, so that MapActivity can look up
        ' GetExternalIDPrefix() & act.Door.
        Dim htdoors As New Hashtable
        Dim bRet As Boolean = True
        Dim recordsArray As LogValueExt() = CType(DeserializeSoftwareEventObject(CStr(obj)), LogValueExt())
        If recordsArray Is Nothing Then
            sErr = "Error in Deserialization"
            Return False
        Else
            Dim sSQLDoors As String = "Select external_id, id, name FROM doors " & "WHERE external_id Is Not NULL "
            Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSQLDoors, conn)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each row As DataRow In dt.Rows
                    Dim d As New DoorData
                    d.id = row("id")
                    d.name = row("name")
                    d.external_id = row("external_id")
                    htdoors(row("external_id")) = d
                Next
            End If
            getActivities(recordsArray, htdoors, conn, True)
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Refreshes occupancy only when occupancy pulling is enabled. It always returns True, so
    ''' success or failure appears only in the log.
    ''' </summary>
    Public Overrides Function UpdateOccupancy(sender As Object) As Boolean
        RaiseLoggedEvent("Occupancy Update Begin:  " & Now.ToLongTimeString, LOG_TYPE.ACTIONS)
        If (m_bPullOccupancy = True) Then
            If (UpdateUsersOccupancy() = True) Then
                RaiseLoggedEvent("Successfully Updated XPE Occupancy: " & Now.ToLongTimeString, LOG_TYPE.ACTIONS)
            Else
                RaiseLoggedEvent("Failed to Update XPE Occupancy: " & Now.ToLongTimeString, LOG_TYPE.CRITICAL)
            End If
        End If
        RaiseLoggedEvent("Occupancy Update Finish:  " & Now.ToLongTimeString, LOG_TYPE.ACTIONS)
        Return True
    End Function

    ''' <summary>
    ''' Polls activities from the service only when activities come from the data manager, and
    ''' returns the poll's result. With polling off it returns True.
    ''' </summary>
    Public Overrides Function UpdateActivities(sender As Object) As Boolean
        Dim bRet As Boolean = True
        RaiseLoggedEvent("Activity Update Begin:  " & Now.ToLongTimeString, LOG_TYPE.ACTIONS)
        If m_bActivitiesFromDM Then
            bRet = GetActivitiesFromDM(m_sLastDMActivity)
        End If
        RaiseLoggedEvent("Activity Update Finish:  " & Now.ToLongTimeString, LOG_TYPE.ACTIONS)
        Return bRet
    End Function

    ''' <summary>
    ''' Order matters. UpdateGroups fills lstTzMain with the time zone ids that UpdateTimeZones
    ''' fetches, and lstGuserGroups with the groups that UpdateGroupsReaders pairs with readers.
    ''' UpdateDoorsAndReaders runs before that pairing because the pairing looks up readers in the
    ''' local table. The first failed step skips the rest, yet the function still returns True.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
        RaiseLoggedEvent("Partial Table Update Begin:  " & Now.ToLongTimeString, LOG_TYPE.ACTIONS)
        Dim bGoodToGo As Boolean = False
        Dim sFullSyncError As String = ""
        bGoodToGo = GetStatus(sFullSyncError)
        Dim lstTzMain As New List(Of Integer)
        Dim lstTzMainObj As New List(Of BaseData)
        Dim lstTzIntervalsObj As New List(Of BaseData)
        Dim lstGroupObj As New List(Of BaseData)
        Dim lstDoorGroups As New List(Of DoorGroupValue)
        Dim lstGuserGroups As New List(Of UserGroupValue)
        Dim lstDoorsObj As New List(Of BaseData)
        Dim lstReadersObj As New List(Of BaseData)
        If bGoodToGo Then
            bGoodToGo = UpdateGroups(lstGroupObj, lstGuserGroups, lstTzMain)
        End If

        If bGoodToGo Then
            bGoodToGo = UpdateTimeZones(lstTzMain, lstTzMainObj, lstTzIntervalsObj)
        End If
        If bGoodToGo Then
            bGoodToGo = UpdateDoorsAndReaders(lstDoorsObj, lstReadersObj)
        End If
        If bGoodToGo Then
            bGoodToGo = UpdateGroupsReaders(lstGuserGroups, lstDoorGroups)
        End If

        RaiseLoggedEvent("Partial Table Update Finish:  " & Now.ToLongTimeString, LOG_TYPE.ACTIONS)
        Return True
    End Function

    ''' <summary>
    ''' Runs the partial sync first, so that groups exist locally before MapGroupUsersData looks
    ''' them up. It then checks the connection again, syncs users and badges, and feeds the mapped
    ''' users to UpdatePictures. It returns True whether or not any step succeeded.
    ''' </summary>
    Public Overrides Function UpdateTables(sender As Object) As Boolean
        Dim sFullSyncError As String = ""
        RaiseLoggedEvent("Full Table Update Begin:  " & Now.ToLongTimeString, LOG_TYPE.ACTIONS)
        UpdatePartialTables(sender)
        Dim bGoodToGo As Boolean = False
        bGoodToGo = GetStatus(sFullSyncError)
        Dim lstUsersObj As New List(Of BaseData)
        If bGoodToGo Then
            bGoodToGo = UpdateUsersAndBadges(lstUsersObj)
        End If
        If bGoodToGo Then
            bGoodToGo = UpdatePictures(lstUsersObj)
        End If
        RaiseLoggedEvent("Full Table Update Finish:  " & Now.ToLongTimeString, LOG_TYPE.ACTIONS)
        Return True
    End Function

    ''' <summary>
    ''' Runs a single sync step, chosen by listName, with fresh empty lists, so no step receives
    ''' input gathered by another. Unsupported lists return False with sErr naming the list. A
    ''' failed connection check returns False with sErr holding the exception text or whatever
    ''' version string was read.
    ''' </summary>
    Public Overrides Function UpdateSingleTable(sender As Object, listName As modDataManagerEnums.LISTS, bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean
        Dim bGoodToGo As Boolean = False
        bGoodToGo = GetStatus(sErr)
        Dim lstGuserGroups As New List(Of UserGroupValue)
        Dim lstGroupsObj As New List(Of BaseData)
        Dim lstGuserObj As New List(Of BaseData)
        Dim lstTzMain As New List(Of Integer)
        Dim lstDoorsObj As New List(Of BaseData)
        Dim lstReadersObj As New List(Of BaseData)
        bGoodToGo = GetStatus(sErr)
        If bGoodToGo Then
            bGoodToGo = False
            Select Case listName
                Case modDataManagerEnums.LISTS.DOORS
                    bGoodToGo = UpdateDoorsAndReaders(lstDoorsObj, lstReadersObj)
                Case modDataManagerEnums.LISTS.GROUPS
                    bGoodToGo = UpdateGroups(lstGroupsObj, lstGuserGroups, lstTzMain)
                Case modDataManagerEnums.LISTS.USERS
                    bGoodToGo = UpdateUsersAndBadges(lstGuserObj)
                Case modDataManagerEnums.LISTS.PICTURES
                    bGoodToGo = UpdatePictures(lstGuserObj)
                Case Else
                    bGoodToGo = False
                    sErr = "Single Table Update not supported for " & listName.ToString
            End Select

        End If

        Return bGoodToGo
    End Function

    ''' <summary>
    ''' Opens or reuses the proxy through createProxy. When a connection object exists, sErr
    ''' receives the service version string even on success, so callers can log it. Any exception
    ''' yields False with its message.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Dim bGoodToGo As Boolean = True
        Try
            bGoodToGo = createProxy(m_htSettings)
            If (connection IsNot Nothing) Then
                sErr = connection.GetActEnterpriseVersion()
            End If
        Catch ex As Exception
            bGoodToGo = False
            sErr = ex.Message
        End Try

        Return bGoodToGo
    End Function

    ''' <summary>
    ''' Fetches all user groups, raises them as group updates and appends them to lstMainGroups.
    ''' Each group's TimeZones ids are appended to lstTimezoneID for the time zone step. Because
    ''' getGroups returns a list and not Nothing, an empty reply still counts as success. The
    ''' deleted-record check then runs against an empty group list.
    ''' </summary>
    Private Function UpdateGroups(ByRef lstMainGroups As List(Of BaseData), ByRef lstUserGroups As List(Of UserGroupValue), ByRef lstTimezoneID As List(Of Integer)) As Boolean
        Dim bGoodToGo As Boolean = False
        lstUserGroups = getGroups()

        Dim lstGroupsToAdd As New List(Of BaseData)

        If lstUserGroups IsNot Nothing Then
            bGoodToGo = True
            For Each g As UserGroupValue In lstUserGroups
                lstTimezoneID.AddRange(g.TimeZones)
                Dim bdGroup As BaseData = MapGroups(g)
                If bdGroup IsNot Nothing Then
                    lstGroupsToAdd.Add(bdGroup)
                End If
            Next
        End If
        If lstGroupsToAdd.Count > 0 Then
            RaiseGroupsUpdated(lstGroupsToAdd)
        End If
        lstMainGroups.AddRange(lstGroupsToAdd)
        lstGroupsToAdd.Clear()
        If (lstTimezoneID.Count > 0) Then
            Dim idList = lstTimezoneID.Select(Function(i) i).Distinct().ToList()
        End If

        ' The full current group list is handed to GetDeletedRecords, and whatever comes back is
        ' raised as removed groups.
        If (bGoodToGo = True) Then
            'get list of groups from DB
            Dim lstDeletedGroupUsers As List(Of BaseData) = GetDeletedRecords("groups", lstMainGroups, True)
            If (lstDeletedGroupUsers IsNot Nothing AndAlso lstDeletedGroupUsers.Count > 0) Then
                RaiseGroupsRemoved(lstDeletedGroupUsers)
            End If
        End If

        Return bGoodToGo
    End Function

    ''' <summary>
    ''' Fetches each time zone id gathered from the groups, maps the zone, and maps each of its time
    ''' periods to an interval. The interval is recorded as a timezone_id dependency of its zone.
    ''' Updates are raised only for non-empty lists, while the removal checks run on every call,
    ''' even when no ids arrived.
    ''' </summary>
    Private Function UpdateTimeZones(ByRef lstTimezoneID As List(Of Integer), ByRef lstTimeZones As List(Of BaseData), ByRef lstTimeZoneIntervals As List(Of BaseData)) As Boolean
        Dim bRet As Boolean = True

        If lstTimezoneID.Count > 0 Then

            For Each id As Integer In lstTimezoneID
                Dim tz As TimeZoneValue = getTimezone(id)
                Dim bdTZ As BaseData = MapTimezone(tz)
                If bdTZ IsNot Nothing Then
                    lstTimeZones.Add(bdTZ)
                End If

                For i As Integer = 0 To tz.TimePeriods.Count - 1
                    ' Interval external ids are the zone number joined to the period index. Zone 3
                    ' with two periods gives "3_0" and "3_1", so the ids stay stable only while
                    ' the period order stays the same.
                    Dim sTzID As String = tz.TimezoneNumber & "_" & i
                    Dim tzi As BaseData = MapTimezoneInterval(tz.TimePeriods(i), sTzID)
                    If tzi IsNot Nothing Then
                        lstTimeZoneIntervals.Add(tzi)
                        bdTZ.lstDependencies.Add(New BaseDataDependency("timezone_id", tzi, ""))
                    End If
                Next

            Next
            If lstTimeZones.Count > 0 Then
                RaiseTimezonesUpdated(lstTimeZones)
            End If

            If lstTimeZoneIntervals.Count > 0 Then
                RaiseTimezoneIntervalsUpdated(lstTimeZoneIntervals)
            End If

        End If

        If (bRet = True) Then
            Dim lstDeletedTimeZones As List(Of BaseData) = GetDeletedRecords("timezones", lstTimeZones, True)
            If (lstDeletedTimeZones IsNot Nothing AndAlso lstDeletedTimeZones.Count > 0) Then
                RaiseTimezonesRemoved(lstDeletedTimeZones)
            End If
            Dim lstDeletedTimeZoneIntervals As List(Of BaseData) = GetDeletedRecords("timezone_intervals", lstTimeZoneIntervals, True)
            If (lstDeletedTimeZoneIntervals IsNot Nothing AndAlso lstDeletedTimeZoneIntervals.Count > 0) Then
                RaiseTimezoneIntervalsRemoved(lstDeletedTimeZoneIntervals)
            End If
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Loads local doors to carry their zone ids into the mapped doors, then pages every door from
    ''' the service. Each door yields a door record and a same-keyed reader. The reader is raised
    ''' before the door, and then both full lists go to the deleted-record checks. Any exception is
    ''' logged, returns False, and skips the removal checks. The connection is closed only if it is
    ''' not already closed.
    ''' </summary>
    Private Function UpdateDoorsAndReaders(ByRef lstMainDoors As List(Of BaseData), ByRef lstMainReaders As List(Of BaseData)) As Boolean
        Dim bRet As Boolean = True
        Dim htDoors As New Hashtable
        Dim conn As DbConnection = Nothing
        Try
            conn = g_dbConn.CreateDbConnection
            conn.Open()
            Dim sSQLDoors As String = "Select external_id, id, zone_1_id, zone_2_id FROM doors " & "WHERE external_id Is Not NULL "
            'Query that will return Doors with readers enabled
            g_dbConn.GetDataTableBySQL(sSQLReadersXPE, conn)
            Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSQLDoors, conn)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each row As DataRow In dt.Rows
                    Dim d As New DoorData
                    d.id = row("id")
                    d.external_id = row("external_id")
                    d.zone_1_id = row("zone_1_id")
                    d.zone_2_id = row("zone_2_id")
                    htDoors(row("external_id")) = d
                Next
            End If
            'get Doors from Zenbebex
            Dim lstDoors As List(Of DoorValueExt) = getDoors()

            'Convert to BaseData
            Dim lstDoorsToSend As New List(Of BaseData)
            Dim lstReaderToSend As New List(Of BaseData)
            For Each d In lstDoors
                ' MapDoor copies zone_1_id and zone_2_id from the local row found under the
                ' service PrimaryKey. Without a match, those zones stay unset on the outgoing
                ' door.
                Dim bdDoor As BaseData = MapDoor(d, htDoors(d.PrimaryKey.ToString()))
                Dim bdReader As BaseData = MapReaders(d)
                If bdDoor IsNot Nothing Then
                    lstDoorsToSend.Add(bdDoor)
                    lstReaderToSend.Add(bdReader)
                    ' The reader carries two dependencies on its door, named after the door's
                    ' entry and exit reader columns, so one reader serves both directions of the
                    ' door.
                    bdReader.lstDependencies.Add(New BaseDataDependency("external_entry_reader_id", bdDoor, ""))
                    bdReader.lstDependencies.Add(New BaseDataDependency("external_exit_reader_id", bdDoor, ""))
                End If
            Next
            'Raise add event
            If lstReaderToSend.Count > 0 Then
                RaiseReadersUpdated(lstReaderToSend)
            End If
            If lstDoorsToSend.Count > 0 Then
                RaiseDoorsUpdated(lstDoorsToSend)
            End If

            lstMainDoors.AddRange(lstDoorsToSend)
            lstMainReaders.AddRange(lstReaderToSend)
            lstDoorsToSend.Clear()
            lstReaderToSend.Clear()
            'Raise remove event
            If bRet Then
                Dim lstDoorsRemoved As List(Of BaseData) = Me.GetDeletedRecords("doors", lstMainDoors, True)
                If lstDoorsRemoved IsNot Nothing AndAlso lstDoorsRemoved.Count > 0 Then
                    RaiseDoorsRemoved(lstDoorsRemoved)
                End If
            End If
            If bRet Then
                Dim lstReadersRemoved As List(Of BaseData) = Me.GetDeletedRecords("readers", lstMainReaders, True)
                If lstReadersRemoved IsNot Nothing AndAlso lstReadersRemoved.Count > 0 Then
                    RaiseReadersRemoved(lstReadersRemoved)
                End If
            End If
        Catch ex As Exception
            DatabaseLogger.AddToDatabaseLog("Exception in update doors : " + ex.Message, LOG_TYPE.CRITICAL)
            bRet = False
        Finally
            If conn IsNot Nothing AndAlso conn.State <> ConnectionState.Closed Then
                conn.Close()
                conn.Dispose()
            End If
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Turns each user group's door groups into group-reader links. A door group number of 0 or
    ''' less is skipped. Each remaining number is matched to the door group list fetched here, and
    ''' every member door becomes one link. Links are raised and then checked for deletions against
    ''' the same list. Any exception logs, returns False and skips both.
    ''' </summary>
    Private Function UpdateGroupsReaders(ByRef lstusrgroups As List(Of UserGroupValue), ByRef lstDoorGroup As List(Of DoorGroupValue)) As Boolean
        Dim bRet As Boolean = True
        Dim htGroups As New Hashtable
        Dim htReaders As New Hashtable
        Dim conn As DbConnection = Nothing
        Dim lstRetGroupReader As New List(Of BaseData)
        Try
            conn = g_dbConn.CreateDbConnection
            conn.Open()
            ' Local id maps keyed by prefixed external_id. MapGroupReadersData reads them to turn
            ' service numbers into local group and reader ids.
            htGroups = GetTableMappingsIntoHashTable("groups", "external_id", False, conn)
            htReaders = GetTableMappingsIntoHashTable("readers", "external_id", False, conn)
            lstDoorGroup = getDoorGroups()
            For Each userGroup As UserGroupValue In lstusrgroups
                For Each DoorGroup As Integer In userGroup.DoorGroups
                    If DoorGroup > 0 Then
                        Dim dr As DoorGroupValue = lstDoorGroup.Find(Function(dgv) dgv.DoorGroupNumber = DoorGroup)
                        If dr IsNot Nothing Then
                            For Each dId As Integer In dr.MemberDoors
                                Dim bdGrUSer As GroupReaderData
                                bdGrUSer = MapGroupReadersData(dId, userGroup, htReaders, htGroups)
                                If bdGrUSer IsNot Nothing Then
                                    lstRetGroupReader.Add(bdGrUSer)
                                End If
                            Next
                        End If

                    End If
                Next
            Next
            If (bRet = True) Then
                If (lstRetGroupReader IsNot Nothing AndAlso lstRetGroupReader.Count > 0) Then
                    RaiseGroupsReadersUpdated(lstRetGroupReader)
                End If
            End If

            If (bRet = True) Then
                Dim lstRemoveItems As List(Of BaseData) = GetDeletedRecords("groups_readers", lstRetGroupReader, True)
                If (lstRemoveItems IsNot Nothing AndAlso lstRemoveItems.Count > 0) Then
                    RaiseGroupsReadersRemoved(lstRemoveItems)
                End If
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Update Groups Readers " & ex.Message, LOG_TYPE.CRITICAL)
        Finally
            If conn IsNot Nothing Then
                If conn.State <> ConnectionState.Closed Then
                    conn.Close()
                    conn.Dispose()
                End If
                conn = Nothing
            End If
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Lists every undeleted door with its entry and exit readers, keeping only readers that have
    ''' an external_id and are not deleted, plus both zone ids and names. The left joins keep doors
    ''' without readers, with null reader columns, which MapActivity turns into -1 or an empty
    ''' string.
    ''' </summary>
    Const sSQLReadersXPE As String = "select r_exit.external_id as exitReader, r_exit.id as exitReaderId,r_exit.name as exitReaderName,
      r_entry.external_id as entryReader,r_entry.id as entryReaderId,r_entry.name as entryReaderName,
      d.id as doorId,d.zone_1_id,d.zone_2_id,(select name from zones where id = d.zone_1_id) as zone_1_name,
     (select name from zones where id = d.zone_2_id) as zone_2_name from doors d
     left join readers r_entry on r_entry.id= d.external_entry_reader_id and r_entry.external_id is not null and r_entry.deleted_at is null
     left join readers r_exit on d.external_exit_reader_id = r_exit.id and r_exit.external_id is not null and r_exit.deleted_at is null where d.deleted_at is null"

    ''' <summary>
    ''' Pushes unsent local badge activities to the service in batches of activity_processing_size,
    ''' oldest updated_at first. Each row goes through AddActivity, and its local id is then placed
    ''' in external_id so the sent-activities event can find the row again. A full batch triggers
    ''' another query and a short batch ends the loop. With 250 waiting rows the batches are 100,
    ''' 100 and 50. Re-querying advances only if sent rows stop matching processed = 0.
    ''' </summary>
    Public Overrides Function SendXPressEntryActivitiesToDM(sender As Object) As Boolean
        If Not m_bActivitiesToDM Then
            Return False
        End If

        RaiseLoggedEvent("Entering SendXPressEntryActivitiesToDM", LOG_TYPE.DEBUG)
        Dim activity_processing_size = 100  'MaxGenericBuffer
        Dim nTosend As Integer = activity_processing_size
        Dim warnings As String = ""
        While (nTosend > 0)

            Dim sSQL As String
            sSQL = "Select * from badge_activities " & "INNER JOIN doors On badge_activities.door_id = doors.id " & "LEFT OUTER JOIN badges On badge_activities.badge_id = badges.id " & " WHERE (badge_activities.external_id Is NULL Or badge_activities.external_id = '') " & " AND (badge_activities.processed = 0) " & "ORDER BY badge_activities.updated_at ASC " & " LIMIT " & activity_processing_size & " "
            Dim drcData As DataRowCollection = Nothing
            Dim lstToSend As New List(Of BaseData)
            Dim wmsConn As DbConnection = Nothing
            Dim wmsTrans As DbTransaction = Nothing
            RaiseLoggedEvent("DB Query:  " & sSQL, LOG_TYPE.ERROR)
            Try
                wmsConn = g_dbConn.CreateDbConnection
                wmsConn.Open()
                drcData = g_dbConn.GetDataRowsBySQL(sSQL, wmsConn)
                nTosend = drcData.Count
                For Each drTE As DataRow In drcData
                    Dim dtTime As DateTime = drTE("updated_at")
                    Dim As1 As ActivityData = New BadgeActivityData(drTE)
                    AddActivity(As1, Nothing, warnings, wmsConn, wmsTrans)
                    As1.external_id = drTE("id")          ' set primary key as we will just go back to DB to set processed
                    'also track last one sent
                    lstToSend.Add(As1)
                Next
            Catch ex As Exception
                RaiseLoggedEvent("Error in SendXPressEntryActivitiesToDM: " & vbCrLf & ex.Message, LOG_TYPE.CRITICAL)
                ' A failed query or push ends the loop after this batch's collected rows are
                ' raised.
                nTosend = 0         ' don't send any more if we catch s fatal error
            Finally
                If wmsConn IsNot Nothing Then
                    If wmsConn.State = ConnectionState.Open Then
                        wmsConn.Close()
                    End If
                    wmsConn.Dispose()
                    wmsConn = Nothing
                End If
            End Try
            If (lstToSend.Count > 0) Then
                RaiseXPEActivitiesSent(lstToSend)
            End If
            If nTosend < activity_processing_size Then      ' no sense re-querying a partial batch
                nTosend = 0
            End If
        End While
    End Function

    'to push activity to Zenbebex
    Public Overrides Function AddActivity(ByVal activityData As ActivityData, ByVal oSessionArgument As Object, ByRef sErr As String, Optional ByVal conn As DbConnection = Nothing, Optional ByVal trans As DbTransaction = Nothing) As modXPEModelDataTypes.ACTIVITY_RESULT
        RaiseLoggedEvent("Sending Activity", LOG_TYPE.ACTIONS)
        Dim aRet As modXPEModelDataTypes.ACTIVITY_RESULT = modXPEModelDataTypes.ACTIVITY_RESULT.SUCCESS
        ' Converted with the machine's local zone, not tz, before it is sent to the service.
        Dim dt As DateTime = activityData.timestamp.ToLocalTime
        Dim islogout = False
        Dim sSQL As String = ""
        Try
            If (activityData.zone_start_id <> activityData.zone_end_id) Then
                sSQL = "SELECT * from doors where id=" & activityData.door_id
                RaiseLoggedEvent("DB Query: " & sSQL, LOG_TYPE.ERROR)
                Dim drcData As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans, sErr)
                If drcData Is Nothing Then
                    Return modXPEModelDataTypes.ACTIVITY_RESULT.EXCEPTION
                ElseIf drcData.Count <> 1 Then
                    sErr = "Activity invalid doors data."
                    Return modXPEModelDataTypes.ACTIVITY_RESULT.INACTIVATE_PERSONNEL
                Else
                    islogout = NullToInteger(drcData(0)("zone_2_id"), -1) = activityData.zone_end_id
                End If
            End If

            sSQL = "Select * from users where id = " & activityData.user_id
            Dim drcUser As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans)
            If drcUser Is Nothing Then
                Return modXPEModelDataTypes.ACTIVITY_RESULT.EXCEPTION
            ElseIf drcUser.Count <> 1 Then
                sErr = "Activity invalid users data."
                Return modXPEModelDataTypes.ACTIVITY_RESULT.INACTIVATE_PERSONNEL
            Else
                ' The local external_id carries the data-manager prefix. RemoveDMPrefix strips it
                ' so that CInt can turn it into the service's user number. A non-numeric remainder
                ' throws and falls into the general catch.
                Dim user_nr = RemoveDMPrefix(NullToString(drcUser(0)("external_id"), ""))
                If (activityData.entry_granted) Then
                    Dim ret As Boolean
                    If (islogout) Then
                        ret = connection.ManualLogin(CInt(user_nr), dt)
                    Else
                        ret = connection.ManualLogout(CInt(user_nr), dt)
                    End If
                    If ret Then
                        aRet = modXPEModelDataTypes.ACTIVITY_RESULT.SUCCESS
                    Else
                        sErr = "Failed to login/logout user"
                        aRet = modXPEModelDataTypes.ACTIVITY_RESULT.EXCEPTION_ACTIVITY_INVALID
                    End If
                End If
            End If
        Catch e As EndpointNotFoundException
            sErr = "Connection Error in add activity: " & vbCrLf & GetExceptionText(e)
            aRet = modXPEModelDataTypes.ACTIVITY_RESULT.CONNECTION_FAILED
        Catch ex As Exception
            sErr = "Error in add activity: " & vbCrLf & GetExceptionText(ex)
            aRet = modXPEModelDataTypes.ACTIVITY_RESULT.EXCEPTION_ACTIVITY_INVALID
        End Try
        RaiseLoggedEvent("Integrated Event Send Activity", LOG_TYPE.ACTIONS)
        Return aRet
    End Function

    ''' <summary>
    ''' Pages all users from the service and, for each one, maps a user, its badges and its group
    ''' membership. Badges and the group link become user_id dependencies of the user. Users, badges
    ''' and group links are raised in that order, and deletions are checked against each full list.
    ''' An empty or missing user list raises nothing and skips every deletion check. Exceptions are
    ''' logged and return False.
    ''' </summary>
    Private Function UpdateUsersAndBadges(ByRef lstUsers As List(Of BaseData)) As Boolean
        Dim bRet As Boolean = True
        Dim lstBadgesToAdd As New List(Of BaseData)
        Dim conn As DbConnection = Nothing
        Dim htGroups As New Hashtable
        Try
            conn = g_dbConn.CreateDbConnection
            conn.Open()
            ' Group ids keyed by prefixed external_id. The full sync raises groups first so that
            ' MapGroupUsersData can resolve a user's group here.
            htGroups = GetTableMappingsIntoHashTable("groups", "external_id", False, conn)
            lstBadgesToAdd = New List(Of BaseData)
            Dim lstGuserGroups As New List(Of BaseData)
            Dim lstActProUsers As List(Of UserValueExt) = getUsers()
            If lstActProUsers IsNot Nothing AndAlso lstActProUsers.Count > 0 Then

                bRet = True

                For Each usrs As UserValueExt In lstActProUsers

                    Dim bdUser As BaseData = MapUser(usrs)
                    If bdUser IsNot Nothing Then
                        lstUsers.Add(bdUser)
                    End If
                    'creating list of badges
                    Dim bdBadges As BaseData() = MapBadges(usrs).ToArray
                    If bdBadges IsNot Nothing AndAlso bdBadges.Count > 0 Then
                        lstBadgesToAdd.AddRange(bdBadges)
                        For Each mp As BadgeData In bdBadges
                            bdUser.lstDependencies.Add(New BaseDataDependency("user_id", mp, ""))
                        Next


                    End If
                    Dim bdGroupUser As BaseData
                    bdGroupUser = MapGroupUsersData(usrs, htGroups)
                    If bdGroupUser IsNot Nothing Then
                        lstGuserGroups.Add(bdGroupUser)
                        bdUser.lstDependencies.Add(New BaseDataDependency("user_id", bdGroupUser, ""))
                    End If
                Next
                If lstUsers.Count > 0 Then
                    RaiseUsersUpdated(lstUsers)
                End If
                If lstBadgesToAdd.Count > 0 Then
                    RaiseBadgesUpdated(lstBadgesToAdd)
                End If
                If lstGuserGroups.Count > 0 Then
                    RaiseGroupsUsersUpdated(lstGuserGroups)
                End If
                If bRet = True Then
                    'Get recently deleted records from user table
                    Dim lstDeletedUsers As List(Of BaseData) = GetDeletedRecords("users", lstUsers, True)
                    If lstDeletedUsers.Count > 0 Then
                        RaiseUsersRemoved(lstDeletedUsers)
                    End If

                    'Get recently deleted records from user_badge table
                    Dim lstDeletedBadges As List(Of BaseData) = GetDeletedRecords("badges", lstBadgesToAdd, True)
                    If lstDeletedBadges.Count > 0 Then
                        RaiseBadgesRemoved(lstDeletedBadges)
                    End If

                    Dim lstDeletedGroupsUsers As List(Of BaseData) = GetDeletedRecords("groups_users", lstGuserGroups, True)
                    If lstDeletedGroupsUsers.Count > 0 Then
                        RaiseGroupsUsersRemoved(lstDeletedGroupsUsers)
                    End If

                End If

            End If


        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed To Update User Groups " & ex.Message, LOG_TYPE.CRITICAL)
        Finally
            If conn IsNot Nothing Then
                If conn.State <> ConnectionState.Closed Then
                    conn.Close()
                    conn.Dispose()
                End If
                conn = Nothing
            End If
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Fetches photos only for users whose external_data_2 marks one as present, and raises them as
    ''' picture updates. Deletions are checked against the collected list only when no exception
    ''' occurred. An exception stops the loop, but pictures gathered before it are still raised.
    ''' </summary>
    Private Function UpdatePictures(ByRef lstUsers As List(Of BaseData)) As Boolean
        Dim bRet As Boolean = True
        Dim lstPic As New List(Of BaseData)
        Dim conn As DbConnection = Nothing
        Dim htUsers As New Hashtable
        Dim picData As PictureData = Nothing
        Try
            htUsers = GetTableMappingsIntoHashTable("users", "external_id", False, conn)
            If lstUsers IsNot Nothing AndAlso lstUsers.Count > 0 Then
                For Each usr As UserData In lstUsers
                    ' MapUser writes "photo_exists=1;" or "photo_exists=0;". Splitting at '='
                    ' leaves "1;" or "0;" in element 1, so only the first triggers a download.
                    If usr.external_data_2.Split("="c)(1).Equals("1;") Then
                        Dim imageBytes As Byte() = GetPicture(usr.external_id)
                        picData = MapPictureData(imageBytes, usr, htUsers)
                    Else
                        picData = Nothing
                    End If

                    If picData IsNot Nothing Then
                        lstPic.Add(picData)
                    End If
                Next
            End If

        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed To Get Pictures Data " & ex.Message, LOG_TYPE.CRITICAL)
        Finally
            If conn IsNot Nothing Then
                If conn.State <> ConnectionState.Closed Then
                    conn.Close()
                    conn.Dispose()
                End If
                conn = Nothing
            End If
        End Try

        If lstPic.Count > 0 Then
            RaisePicturesUpdated(lstPic)
        End If
        If bRet = True Then
            Dim lstDeletedPic As List(Of BaseData) = GetDeletedRecords("pictures", lstPic, True)
            If lstDeletedPic IsNot Nothing AndAlso lstDeletedPic.Count > 0 Then
                RaisePicturesRemoved(lstDeletedPic)
            End If
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Builds the lookups MapActivity needs: local users and badges keyed by their external_id,
    ''' plus the door-reader table from sSQLReadersXPE. A failure logs and returns False, leaving
    ''' whatever was filled so far in place.
    ''' </summary>
    Private Function FetchHashTablesForActivities(ByRef htUsers As Hashtable, ByRef htBadges As Hashtable, ByRef dtReaders As DataTable, conn As DbConnection) As Boolean
        Dim bRet As Boolean = True
        Try
            Dim sSQLUsers As String = "Select external_id, id, last_name, first_name FROM users " & "WHERE external_id Is Not NULL "
            Dim sSQLBadges As String = "Select external_id, id, badge_no, user_id FROM badges " & "WHERE external_id Is Not NULL "
            Dim dt As DataTable
            dtReaders = g_dbConn.GetDataTableBySQL(sSQLReadersXPE, conn)
            dt = g_dbConn.GetDataTableBySQL(sSQLUsers, conn)
            'Filling in Hashtables for upcoming possible activities
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each row As DataRow In dt.Rows
                    Dim bdU As New UserData
                    bdU.id = row("id")
                    bdU.first_name = row("first_name")
                    bdU.last_name = row("last_name")
                    bdU.external_id = row("external_id")
                    htUsers(row("external_id")) = bdU
                Next
            End If
            dt = g_dbConn.GetDataTableBySQL(sSQLBadges, conn)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each row As DataRow In dt.Rows
                    Dim bd As New BadgeData
                    bd.id = row("id")
                    bd.badge_no = row("badge_no")
                    bd.external_id = row("external_id")
                    bd.user_id = row("user_id")
                    htBadges(row("external_id")) = bd
                Next
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Error In Zenbebex UpdateActivities:" & ex.Message, LOG_TYPE.CRITICAL)
        End Try
        Return bRet
    End Function


    ''' <summary>
    ''' Turns service log records into local activities. Each record is first checked against
    ''' undeleted badge activities stored under the prefixed EventID, and then against an activity
    ''' for the same user at the same UTC time. New records go to MapActivity, and the mapped list
    ''' is raised only when activities come from the data manager, through the message queue when
    ''' MSMQ is enabled or directly otherwise. The latest UTC time seen then advances
    ''' m_dtLastActivity and is saved to the settings.
    ''' </summary>
    Public Function getActivities(recordsArray As LogValueExt(), htdoors As Hashtable, conn As DbConnection, bIsEvent As Boolean) As Boolean
        Dim bRet As Boolean = True
        Dim lstActivityList As New List(Of BaseData)

        Dim htUsers As New Hashtable
        Dim htBadges As New Hashtable
        Dim dtReaders As New DataTable
        ' The returned flag is not checked, so a failed lookup leaves partly filled maps and empty
        ' matches for the rest of the batch.
        FetchHashTablesForActivities(htUsers, htBadges, dtReaders, conn)
        Dim dtMax As DateTime
        For Each rd As LogValueExt In recordsArray
            Dim eventId As String = CStr(rd.EventID)
            ' Service times are local to the configured zone. ConvertTimeToUtc with tz maps them
            ' to UTC before they are compared or stored.
            Dim dtTimeUtc = TimeZoneInfo.ConvertTimeToUtc(rd.[When], tz)
            Dim sSQL As String = "SELECT * FROM badge_activities WHERE deleted_at IS NULL AND external_id = '" & GetExternalIDPrefix() & eventId & "'"
            Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSQL, conn)
            If dt IsNot Nothing Then
                If (dt.Rows.Count > 0) Then
                    bRet = True
                    RaiseLoggedEvent("ACT Pro Event Already Existing in badge_activities:  ", LOG_TYPE.ACTIONS)
                    GoTo Finished
                End If
            End If

            Dim actUser As UserData = htUsers(GetExternalIDPrefix() & rd.UserNumber.ToString())

            ' The timestamp is formatted to seven fractional digits, and FFFFFFF drops trailing
            ' zeros, so the text must match how the stored value renders.
            Dim commandText As String = "SELECT id from badge_activities where user_id=" & actUser.id & " AND timestamp='" & Format(NullToDate(dtTimeUtc), "yyyy-MM-dd HH:mm:ss.FFFFFFF") & "'"
            Dim userId As Integer = g_dbConn.ExecuteScalarQuery(commandText, "", conn, Nothing, "")

            If userId > 0 Then
                GoTo Finished
            End If

            Dim bdAct As BaseData = MapActivity(rd, htdoors, htUsers, htBadges, dtReaders)
            ' dtMax starts at DateTime.MinValue and keeps the latest UTC time of the records that
            ' reach mapping, including those MapActivity drops.
            If dtTimeUtc > dtMax Then dtMax = dtTimeUtc
            If bdAct IsNot Nothing Then
                lstActivityList.Add(bdAct)
            End If
        Next
        If (bRet = True) Then
            If (lstActivityList IsNot Nothing AndAlso lstActivityList.Count > 0) Then
                If m_bActivitiesFromDM Then
                    If Me.m_bEnableMSMQ Then
                        Me.RaiseMessageQueueDataChanged(lstActivityList)
                    Else
                        RaiseActivitiesAdded(lstActivityList)
                    End If
                    RaiseLoggedEvent("Activities Added", LOG_TYPE.ACTIONS)
                End If
            End If
        End If

        If (bRet = True) Then
            ' m_dtLastActivity only moves forward. It is written to last_activity in the settings
            ' and announced so the base can persist it.
            If dtMax > m_dtLastActivity Then
                m_dtLastActivity = dtMax
                m_htSettings("last_activity") = m_dtLastActivity
                RaiseTableStateChangedFromDataManager("last_activity", m_dtLastActivity)
            End If
        End If

        lstActivityList.Clear()
Finished:
        Return bRet

    End Function

    ''' <summary>
    ''' Polls the service door by door for logs from a start time up to now. The start is now minus
    ''' m_activity_hrs, moved later to m_dtLastActivity when that is set and newer. With 24 hours at
    ''' 10:00 and a last activity of 08:00 today, the start is 08:00. Each local door's external_id
    ''' is stripped of the prefix, parsed as the service door number, and its logs go through
    ''' getActivities.
    ''' </summary>
    Public Function GetActivitiesFromDM(ByVal sLastUpdate As String) As Boolean
        Dim bRet As Boolean = True
        Dim htdoors As New Hashtable
        Dim dtTime As DateTime
        Dim dtNow As DateTime
        dtTime = DateAdd(DateInterval.Hour, -m_activity_hrs, DateTime.Now)
        dtNow = DateTime.Now
        Dim conn As DbConnection = Nothing
        Try
            Dim dt As DataTable
            Dim csSQL As String
            conn = g_dbConn.CreateDbConnection
            conn.Open()

            'override last xpe activity from db with service memory
            If (m_dtLastActivity <> Convert.ToDateTime("1/1/0001")) Then
                If (m_dtLastActivity > dtTime) Then
                    dtTime = m_dtLastActivity
                End If
            End If

            csSQL = "Select external_id, id, name FROM doors " & "WHERE external_id Is Not NULL "
            dt = g_dbConn.GetDataTableBySQL(csSQL, conn)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each row As DataRow In dt.Rows
                    Dim d As New DoorData
                    d.id = row("id")
                    d.name = row("name")
                    d.external_id = row("external_id")
                    htdoors(row("external_id")) = d
                Next
            End If
            If htdoors.Count > 0 Then
                Dim doorEnumerator As IEnumerator = htdoors.GetEnumerator
                While (doorEnumerator.MoveNext)
                    Dim sDoorList As String
                    sDoorList = CType(doorEnumerator.Current.value, DoorData).external_id
                    Dim iGlobalDoor As Integer
                    iGlobalDoor = CInt(RemoveDMPrefix(sDoorList))
                    Dim activitiesList As List(Of LogValueExt) = getLogsPerDoor(iGlobalDoor, dtTime, dtNow)
                    Dim recordsArray As LogValueExt() = activitiesList.ToArray()
                    getActivities(recordsArray, htdoors, conn, False)
                End While
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Error In Zenbebex UpdateActivities:" & ex.Message, LOG_TYPE.CRITICAL)
        Finally
            If conn IsNot Nothing Then
                conn.Close()
                conn.Dispose()
            End If
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Reads today's last-location tracking once, since totalPages is fixed at 1, and raises each
    ''' mapped user's last reader and zone. It returns True only when the reply has entries. An
    ''' empty reply or any exception returns False, and exceptions are swallowed without a log
    ''' entry.
    ''' </summary>
    Private Function UpdateUsersOccupancy() As Boolean
        Dim bRet As Boolean = False
        Dim htReaders As New Hashtable
        Dim conn As DbConnection = Nothing
        Dim totalPages As Integer = 1
        Dim currentPage As Integer = 0
        Dim dt As New DataTable
        Dim htDoors As New Hashtable

        Try
            conn = g_dbConn.CreateDbConnection
            conn.Open()
            Dim sSQlDoor As String
            sSQlDoor = "Select external_id, id, name, zone_1_id, zone_2_id, external_entry_reader_id
                                    FROM doors " & "WHERE external_id Is Not NULL "
            dt = g_dbConn.GetDataTableBySQL(sSQlDoor, conn)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each row As DataRow In dt.Rows
                    Dim d As New DoorData
                    d.id = row("id")
                    d.name = row("name")
                    d.external_id = row("external_id")
                    d.zone_1_id = row("zone_1_id")
                    d.zone_2_id = row("zone_2_id")
                    ' The door map is keyed by the prefixed external_id, which MapUserLastZone
                    ' rebuilds from the tracked GlobalDoor.
                    d.external_entry_reader_id = row("external_entry_reader_id")
                    htDoors(row("external_id")) = d
                Next
            End If

            htReaders = GetTableMappingsIntoHashTable("readers", "external_id", False, conn)
            Do While currentPage < totalPages
                Dim userTrack As UserTrackValueExt() = getOccupancy()
                Dim lstUserLastZone As New List(Of BaseData)
                If userTrack.Count > 0 Then
                    bRet = True
                    For Each userTrackValue As UserTrackValueExt In userTrack
                        If (userTrackValue IsNot Nothing) Then
                            Dim bdUSerLastZONE As BaseData
                            bdUSerLastZONE = MapUserLastZone(userTrackValue, htReaders, htDoors)
                            If bdUSerLastZONE IsNot Nothing Then
                                lstUserLastZone.Add(bdUSerLastZONE)
                            End If
                        End If

                    Next
                    If (lstUserLastZone.Count > 0) Then
                        RaiseUsersLastZoneUpdated(lstUserLastZone, False)
                    End If
                    lstUserLastZone.Clear()
                Else
                    bRet = False
                End If
                currentPage += 1
            Loop
        Catch
            bRet = False
        Finally
            If conn IsNot Nothing Then
                If conn.State <> ConnectionState.Closed Then
                    conn.Close()
                    conn.Dispose()
                End If
                conn = Nothing
            End If
        End Try
        Return bRet
    End Function

    ' Mapping of Groups in act pro
    Private Function MapGroups(ByVal group As UserGroupValue) As BaseData
        Dim bd As New GroupData
        If group IsNot Nothing Then
            bd.external_id = group.PrimaryKey
            bd.name = group.UserGroupName
            Return bd
        Else
            Return Nothing
        End If
    End Function

    ' Mapping of Timezone in act pro
    Private Function MapTimezone(ByVal tz As TimeZoneValue) As BaseData
        Dim bd As New TimezoneData
        If tz IsNot Nothing AndAlso tz.PrimaryKey > 0 Then

            bd.external_id = tz.PrimaryKey
            bd.name = tz.TimezoneName

            Return bd
        Else
            Return Nothing
        End If
    End Function

    ' Mapping of TimezoneIntervals in act pro
    Private Function MapTimezoneInterval(ByVal tzi As TimePeriod, ByVal tzID As String) As BaseData
        Dim bd As New TimezoneIntervalData
        Dim fromTime As DateTime = DateTime.Parse("1970-01-01 " & tzi.FromHour & ":" & tzi.FromMinute)
        Dim toTime As DateTime = DateTime.Parse("1970-01-01 " & tzi.ToHour & ":" & tzi.ToMinute)
        If fromTime <> toTime Then
            bd.external_id = tzID
            bd.start_time = fromTime
            bd.end_time = toTime
            bd.monday = tzi.monday
            bd.tuesday = tzi.tuesday
            bd.wednesday = tzi.wednesday
            bd.thursday = tzi.thursday
            bd.friday = tzi.friday
            bd.saturday = tzi.saturday
            bd.sunday = tzi.sunday
        Else
            bd = Nothing
        End If
        Return bd
    End Function


    'Mapping of door defined by Zenbebex to Door structure of XPressEntry
    Private Function MapDoor(ByVal door As DoorValueExt, d As DoorData) As BaseData
        Dim bd As New DoorData
        If d IsNot Nothing Then
            bd.zone_1_id = d.zone_1_id
            bd.zone_2_id = d.zone_2_id
        End If
        If door IsNot Nothing Then
            bd.external_id = door.PrimaryKey
            bd.name = door.Name
            bd.external_data_2 = door.LocalDoorNumber
            bd.external_data = door.ControllerAddress
            Return bd
        Else
            Return Nothing
        End If
    End Function

    'Mapping of User defined by Zenbebex to User structure of XPressEntry
    Private Function MapUser(ByVal user As UserValueExt) As BaseData
        Dim bd As New UserData
        If user IsNot Nothing Then
            bd.first_name = user.Forename
            bd.last_name = user.Surname
            bd.email = user.Email
            bd.external_id = user.PrimaryKey
            bd.telephone = user.MobileNumber
            If Not (user.StartValid.Equals(user.EndValid)) Then
                If Not (user.StartValid.Date.Equals(Convert.ToDateTime("1/1/1996"))) Then
                    bd.start_date = user.StartValid
                    bd.end_date = user.EndValid
                End If
            End If
            bd.external_data = user.Group
            bd.is_visitor = user.Visitor
            If (user.HasPhotograph = True) Then
                bd.external_data_2 = "photo_exists=1;"
            Else
                bd.external_data_2 = "photo_exists=0;"
            End If
            Return bd
        Else
            Return Nothing
        End If
    End Function
    'Mapping of badges defined by Zenbebex to Badges structure of XPressEntry

    Public Function MapBadges(ByVal user As UserValueExt, Optional htBadgeTypes As Hashtable = Nothing) As List(Of BadgeData)
        Dim bd As List(Of BadgeData) = New List(Of BadgeData)
        Try
            If (CType(user.OneToOneCard, Long) > 0) Then
                Dim badge As BadgeData = New BadgeData
                badge.external_id = user.UserNumber & "-" & user.OneToOneCard
                badge.badge_no = user.OneToOneCard
                badge.external_data = user.UserNumber
                bd.Add(badge)
            End If

            ' Making seperate entries in badges table for all 4 cards allocated to a user.
            If (user.Cards.Length > 0) Then
                For Each cards As UInteger In user.Cards
                    Dim cardNumber As Integer = CType(cards, Integer)
                    If cardNumber > 0 Then
                        Dim badge As BadgeData = New BadgeData
                        badge.external_id = user.UserNumber & "-" & cardNumber
                        badge.badge_no = cardNumber
                        badge.external_data = user.UserNumber

                        bd.Add(badge)
                    End If
                Next
            End If

        Catch ex As Exception
            bd = Nothing
            RaiseLoggedEvent("Error Occured in User Badge mapping!!" & ex.Message, LOG_TYPE.CRITICAL)
        End Try
        Return bd
    End Function
    'Mapping of user photograph defined by Zenbebex to user pictures table of XPressEntry.
    Public Function MapPictureData(ByVal userImage As Byte(), ByVal ud As UserData, Optional htUsers As Hashtable = Nothing) As PictureData
        Dim picData As New PictureData()
        picData.external_id = ud.external_id
        If (htUsers IsNot Nothing AndAlso htUsers.ContainsKey(GetExternalIDPrefix() & ud.external_id)) Then
            picData.user_id = CInt(htUsers(GetExternalIDPrefix() & ud.external_id))
        End If
        Dim picByte As Byte() = Nothing
        Try
            picByte = userImage
        Catch ex As Exception
            picByte = Nothing
        End Try

        If picByte IsNot Nothing Then
            picData.picture = picByte
        Else
            picData = Nothing
        End If
        Return picData
    End Function

    ''' <summary>
    ''' Links a user to its single group. The group must already exist locally under the prefixed
    ''' group number. The link id joins user and group, so user key 42 in group 3 gives "42_3". An
    ''' unknown group gives Nothing.
    ''' </summary>
    Private Function MapGroupUsersData(ByVal usr As UserValueExt, ByVal htGroups As Hashtable) As BaseData
        Dim ud As GroupUserData = Nothing
        Try
            If htGroups IsNot Nothing Then
                If htGroups.ContainsKey(GetExternalIDPrefix() & usr.Group.ToString()) Then
                    ud = New GroupUserData
                    ud.external_id = usr.PrimaryKey & "_" & usr.Group.ToString()
                    ud.group_id = CInt(htGroups(GetExternalIDPrefix() & usr.Group.ToString()))
                End If
            End If

        Catch ex As Exception
            ud = Nothing
            RaiseLoggedEvent("Error Occured in Groups Users mapping!!" & ex.Message, LOG_TYPE.CRITICAL)
        End Try
        Return ud
    End Function

    ''' <summary>
    ''' Links a user group to the reader found under the prefixed member door number. Both must
    ''' exist locally, or Nothing is returned. The link id is door then group, so door 12 in group 4
    ''' gives "12_4".
    ''' </summary>
    Private Function MapGroupReadersData(ByVal DoorId As Integer, ByVal usr As UserGroupValue, ByVal htReaders As Hashtable, ByVal htGroups As Hashtable) As BaseData
        Dim ud As GroupReaderData = Nothing
        Try
            If htGroups IsNot Nothing Then
                If htGroups.ContainsKey(GetExternalIDPrefix() & usr.UserGroupNumber.ToString()) AndAlso htReaders IsNot Nothing AndAlso htReaders.ContainsKey(GetExternalIDPrefix() & DoorId.ToString()) Then
                    ud = New GroupReaderData
                    ud.external_id = DoorId & "_" & usr.UserGroupNumber.ToString()
                    ud.group_id = CInt(htGroups(GetExternalIDPrefix() & usr.UserGroupNumber.ToString()))
                    ud.reader_id = CInt(htReaders(GetExternalIDPrefix() & DoorId.ToString()))
                End If
            End If

        Catch ex As Exception
            ud = Nothing
            RaiseLoggedEvent("Error Occured in Groups Users mapping!!" & ex.Message, LOG_TYPE.CRITICAL)
        End Try
        Return ud
    End Function

    ''' <summary>
    ''' Makes the single reader for a door, reusing the door's PrimaryKey as its external id and
    ''' prefixing its name with "Reader-".
    ''' </summary>
    Private Function MapReaders(ByVal door As DoorValueExt) As BaseData
        Dim ud As ReaderData = Nothing
        Try
            If door IsNot Nothing Then
                ud = New ReaderData
                ud.external_id = door.PrimaryKey
                ud.name = "Reader-" & door.Name
            End If

        Catch ex As Exception
            ud = Nothing
            RaiseLoggedEvent("Error Occured in Groups Users mapping!!" & ex.Message, LOG_TYPE.CRITICAL)
        End Try
        Return ud
    End Function

    ''' <summary>
    ''' Classifies the event against the granted, denied and described-denied lists in that order,
    ''' and drops any code that is in none of them. User and badge come from the lookups when found.
    ''' Manual login and logout take the zones from the settings and return before any door is
    ''' needed. Other events need a local door, and an event without one throws at actDoor.id and is
    ''' dropped by the catch. The reader and zones then come from the door-reader table.
    ''' </summary>
    Private Function MapActivity(ByVal act As LogValueExt, ByVal htdoors As Hashtable, ByVal htUsers As Hashtable, ByVal htBadges As Hashtable, ByVal dtReaders As DataTable) As BaseData
        Dim ad As ActivityData = Nothing
        Dim actDoor As DoorData = htdoors(GetExternalIDPrefix() & act.Door.ToString())
        Try
            If act IsNot Nothing Then
                ad = New BadgeActivityData

                If m_AccessGranted_events.Contains(CType(act.[Event], ZenbebexEventType)) Then
                    ad.entry_granted = True
                    ad.notes = "Access Granted"
                ElseIf m_AccessDenied_events.Contains(CType(act.[Event], ZenbebexEventType)) Then
                    ad.entry_granted = False
                    ad.notes = "Access Denied"
                ElseIf m_AccessDeniedDesc_events.Contains(CType(act.[Event], ZenbebexEventType)) Then
                    ad.entry_granted = False
                    ad.notes = "Access Denied : " & act.DisplayEventDescription
                Else
                    ad = Nothing
                    Return ad
                End If

                If htUsers IsNot Nothing Then
                    If htUsers.ContainsKey(GetExternalIDPrefix() & act.UserNumber.ToString()) Then
                        Dim ud As New UserData
                        ud = htUsers(GetExternalIDPrefix() & act.UserNumber.ToString())
                        ad.user_id = ud.id
                        ad.user_name = ud.last_name & ", " & ud.first_name
                    End If
                End If
                ad.external_id = act.EventID
                ad.timestamp = TimeZoneInfo.ConvertTimeToUtc(act.[When], tz)

                If htBadges IsNot Nothing Then
                    If htBadges.ContainsKey(GetExternalIDPrefix() & act.UserNumber.ToString()) Then
                        Dim bud As New BadgeData
                        bud = htBadges(GetExternalIDPrefix() & act.UserNumber.ToString())
                        ad.badge_no = bud.badge_no
                        ad.badge_id = bud.id
                    End If
                End If
                If (act.[Event] = ZenbebexEventType.MANUALLY_LOGGED_IN OrElse act.[Event] = ZenbebexEventType.MANUALLY_LOGGED_OUT) Then
                    If (act.[Event] = ZenbebexEventType.MANUALLY_LOGGED_IN) Then
                        ' A manual login runs from the logout zone to the login zone, and a manual
                        ' logout runs the reverse.
                        ad.zone_start_id = m_logout_zone
                        ad.zone_start_name = m_logout_zone_name
                        ad.zone_end_id = m_login_zone
                        ad.zone_end_name = m_login_zone_name
                    ElseIf (act.[Event] = ZenbebexEventType.MANUALLY_LOGGED_OUT) Then
                        ad.zone_start_id = m_login_zone
                        ad.zone_start_name = m_login_zone_name
                        ad.zone_end_id = m_logout_zone
                        ad.zone_end_name = m_logout_zone_name
                    End If
                    Return ad
                End If

                ad.door_id = actDoor.id
                ad.door_name = actDoor.name

                If dtReaders IsNot Nothing Then
                    Dim strFilterReader As String = ""
                    'Logout condition
                    If m_exit_events.Contains(CType(act.[Event], ZenbebexEventType)) Then
                        ' The door's exit reader is matched by the prefixed service door number.
                        ' For a door with zone_1 5 and zone_2 7, an exit runs 7 to 5 and an entry
                        ' runs 5 to 7.
                        strFilterReader = "exitReader = '" & GetExternalIDPrefix() & act.Door & "'"
                        Dim dr() As DataRow
                        dr = dtReaders.Select(strFilterReader)

                        If dr.Length > 0 Then
                            ad.reader_id = modGeneral.NullToInteger(dr(0)("exitReaderId"), -1)
                            ad.reader_name = modGeneral.NullToString(dr(0)("exitReaderName"), "")
                            ad.door_id = modGeneral.NullToInteger(dr(0)("doorId"), -1)
                            ' Logout is only supported to external identy be opposit direction
                            ad.zone_start_id = modGeneral.NullToInteger(dr(0)("zone_2_id"), -1)
                            ad.zone_end_id = modGeneral.NullToInteger(dr(0)("zone_1_id"), -1)
                            ad.zone_start_name = modGeneral.NullToString(dr(0)("zone_2_name"), "")
                            ad.zone_end_name = modGeneral.NullToString(dr(0)("zone_1_name"), "")
                        End If
                    Else
                        strFilterReader = "entryReader = '" & GetExternalIDPrefix() & act.Door & "'"
                        Dim dr() As DataRow
                        dr = dtReaders.Select(strFilterReader)
                        If dr.Length > 0 Then
                            ad.reader_id = modGeneral.NullToInteger(dr(0)("entryReaderId"), -1)
                            ad.reader_name = modGeneral.NullToString(dr(0)("entryReaderName"), "")
                            ad.door_id = modGeneral.NullToInteger(dr(0)("doorId"), -1)
                            ad.zone_start_id = modGeneral.NullToInteger(dr(0)("zone_1_id"), -1)
                            ad.zone_end_id = modGeneral.NullToInteger(dr(0)("zone_2_id"), -1)
                            ad.zone_start_name = modGeneral.NullToString(dr(0)("zone_1_name"), "")
                            ad.zone_end_name = modGeneral.NullToString(dr(0)("zone_2_name"), "")
                        End If
                    End If
                Else
                    RaiseLoggedEvent("Cannot map reader!!", LOG_TYPE.ACTIONS)
                End If


            Else
                Return Nothing
            End If
        Catch ex As Exception
            ad = Nothing
            RaiseLoggedEvent("Error Occured in Activity Mapping!!" & ex.Message, LOG_TYPE.CRITICAL)
        End Try
        Return ad
    End Function

    ''' <summary>
    ''' Maps one tracking record to a user's last reader and zone, keyed by prefixed user number.
    ''' Reader and zone are found by the prefixed GlobalDoor and stay unset when absent. Both
    ''' timestamps use the same UTC-converted time.
    ''' </summary>
    Public Function MapUserLastZone(ByVal userLocation As UserTrackValueExt, ByVal htReaders As Hashtable, ByVal htDoors As Hashtable) As UserLastZoneData
        Dim ulzd As New UserLastZoneData()
        If userLocation IsNot Nothing Then
            ulzd.external_id = GetExternalIDPrefix() & userLocation.UserNumber
            Dim GlobalDoor = GetExternalIDPrefix() & userLocation.GlobalDoor.ToString()
            If htReaders IsNot Nothing AndAlso htReaders.ContainsKey(GlobalDoor) Then

                ulzd.last_seen_reader_id = CType(htReaders(GlobalDoor), Integer)
            End If

            If htDoors IsNot Nothing AndAlso htDoors.ContainsKey(GlobalDoor) Then
                Dim door As DoorData = CType(htDoors(GlobalDoor), DoorData)
                ulzd.current_zone_id = door.zone_1_id ' current Zone will be considered as zone_1 becauses its based on entry event
            End If

            ulzd.last_seen_timestamp = TimeZoneInfo.ConvertTimeToUtc(userLocation.[When], tz)
            ulzd.current_zone_timestamp = TimeZoneInfo.ConvertTimeToUtc(userLocation.[When], tz)

            Return ulzd
        Else
            Return Nothing
        End If
    End Function


    'Registering for log events
    Public Overrides Sub StartWatchingTables()
        If Not (m_bActivitiesFromDM Or Me.m_bPullOccupancy) Then
            RaiseLoggedEvent("Zenbebex DM Needs to Pull Occupancy or Activites to Watch Tables", LOG_TYPE.CRITICAL)
            Exit Sub
        End If
        MyBase.StartWatchingTables()
        RegisterLogEvents()
    End Sub


    'UnRegistering for log events
    Public Overrides Sub StopWatchingTables()
        UnRegisterLogEvents()
        MyBase.StopWatchingTables()
    End Sub
    'Register for log events of zenbebex.
    Public Sub RegisterLogEvents()
        If m_bRegisteredForEvents Then
            Exit Sub
        End If

        Dim result As Boolean = True
        result = createProxy(m_htSettings)

        SyncLock oConnectionLock
            If result AndAlso connection IsNot Nothing AndAlso connection.State = CommunicationState.Opened AndAlso serverAvailable = 1 Then
                connection.RegisterForLogEvents("XPressEntry")
                m_bRegisteredForEvents = True
            End If
        End SyncLock
    End Sub


    'UnRegister for log events of zenbebex.
    Public Sub UnRegisterLogEvents()
        ' Sends the unregister only for an open channel with a session result of 1. Otherwise the
        ' flag stays set, so a later stop tries again.
        If Not m_bRegisteredForEvents Then
            Exit Sub
        End If
        Dim result As Boolean = True
        result = createProxy(m_htSettings)

        If m_bRegisteredForEvents Then
            If result = True Then
                If connection IsNot Nothing AndAlso connection.State = CommunicationState.Opened AndAlso serverAvailable = 1 Then
                    connection.UnRegisterForLogEvents("XPressEntry")
                    m_bRegisteredForEvents = False
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Guards the registration call in RegisterLogEvents against concurrent use of the connection.
    ''' </summary>
    Private oConnectionLock As New Object
    Public connection As ACTPublicAPI.ActEnterprisePublicAPI_ExtClient = Nothing
    ''' <summary>
    ''' Holds the code returned by EstablishPublicSession. Every check here treats only 1 as an
    ''' established session.
    ''' </summary>
    Private serverAvailable As Integer = 8

    ''' <summary>
    ''' The instance context wraps Me, so the service's callbacks reach OnLogEvents and
    ''' OnStatusChangeEvents on this object.
    ''' </summary>
    Private ic As System.ServiceModel.InstanceContext = Nothing


    ''' <summary>
    ''' Reuses an open channel with an established session. A missing or unopened channel is
    ''' replaced by a new net.tcp client at the configured address and port, with Windows
    ''' credentials and a public session opened from the settings. Only a session result of 1
    ''' returns True. An open channel whose result is not 1 is not rebuilt and returns False, and
    ''' any exception returns False without a log entry.
    ''' </summary>
    Public Function createProxy(ByVal htSettings As Hashtable) As Boolean
        Try
            If Not connection Is Nothing Then
                If Not connection.State = CommunicationState.Opened Then
                ElseIf serverAvailable = 1 Then
                    Return True
                End If
            End If
            If connection Is Nothing OrElse (connection.State <> CommunicationState.Opened) Then
                Dim addr As EndpointAddress = New EndpointAddress(New Uri("net.tcp://" & m_serverIP & ":" & m_servicePort & "/ActEnterprisePublicUintAPI"))
                ic = New System.ServiceModel.InstanceContext(Me)
                connection = New ACTPublicAPI.ActEnterprisePublicAPI_ExtClient(ic, "NetTcpBinding_IActEnterprisePublicAPI_Ext", addr)

                connection.ClientCredentials.Windows.ClientCredential.UserName = htSettings("user")
                connection.ClientCredentials.Windows.ClientCredential.Domain = htSettings("domain")
                connection.ClientCredentials.Windows.ClientCredential.Password = htSettings("password")
                ' Opens the service session with the database credentials from the settings and
                ' identifies this process by the OS user and machine name. The result is kept in
                ' serverAvailable for later checks.
                serverAvailable = connection.EstablishPublicSession(htSettings("dbuser"), htSettings("dbpassword"), Environment.UserName, Environment.MachineName, "XPressEntry")

                If serverAvailable = 1 Then
                    DatabaseLogger.AddToDatabaseLog("Connection successfully established", LOG_TYPE.ACTIONS, LOG_SOURCE.DATA_MANAGER)
                    Return True
                Else
                    DatabaseLogger.AddToDatabaseLog("Could not login to service", LOG_TYPE.CRITICAL, LOG_SOURCE.DATA_MANAGER)

                End If
            End If
        Catch ex As Exception
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Service push of new log records. It builds the prefixed door lookup and runs the records
    ''' through getActivities as an event batch on its own connection. Failures are only logged to
    ''' the database, because the call runs on a service thread.
    ''' </summary>
    Public Sub OnLogEvents(logEvent() As LogValueExt) Implements IActEnterprisePublicAPI_ExtCallback.OnLogEvents
        DatabaseLogger.AddToDatabaseLog("event change", LOG_TYPE.ACTIONS)
        Dim conn As DbConnection = Nothing
        Dim htdoors As New Hashtable
        Try

            conn = g_dbConn.CreateDbConnection
            conn.Open()

            Dim sSQLDoors As String = "Select external_id, id, name FROM doors " & "WHERE external_id Is Not NULL "
            Dim dtdoors As DataTable = g_dbConn.GetDataTableBySQL(sSQLDoors, conn)
            If dtdoors IsNot Nothing AndAlso dtdoors.Rows.Count > 0 Then
                For Each row As DataRow In dtdoors.Rows
                    Dim eventDoor As New DoorData
                    eventDoor.id = row("id")
                    eventDoor.name = row("name")
                    eventDoor.external_id = row("external_id")
                    htdoors(row("external_id")) = eventDoor
                Next
            End If
            getActivities(logEvent, htdoors, conn, True)
        Catch ex As Exception
            DatabaseLogger.AddToDatabaseLog("Exception in OnLogEvents : " + ex.Message, LOG_TYPE.CRITICAL)
        Finally
            If conn IsNot Nothing Then
                If conn.State <> ConnectionState.Closed Then
                    conn.Close()
                    conn.Dispose()
                End If
                conn = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Status changes are only logged. No state is updated.
    ''' </summary>
    Public Sub OnStatusChangeEvents(statusEvents() As StatusValueExt) Implements IActEnterprisePublicAPI_ExtCallback.OnStatusChangeEvents
        DatabaseLogger.AddToDatabaseLog("status change", LOG_TYPE.ACTIONS)

    End Sub

    ''' <summary>
    ''' Pages doors until the service returns an empty array. The value passed as start grows by
    ''' m_pagesize each call, so with 100 it goes 0, 100, 200. The reply must be an array, and an
    ''' empty one ends the loop.
    ''' </summary>
    Friend Function getDoors() As List(Of DoorValueExt)
        Dim singleDoorGroup As DoorValueExt()
        Dim lstSingleGroups As New List(Of DoorValueExt)
        Dim hasMore As Boolean = True
        Dim myPageSize As Integer = Me.m_pagesize
        Dim currentPage As Integer = 0

        Do
            singleDoorGroup = connection.GetDoors(currentPage, myPageSize, True, True)
            If singleDoorGroup.Length > 0 Then
                lstSingleGroups.AddRange(singleDoorGroup)
            Else
                hasMore = False
            End If
            currentPage += m_pagesize
        Loop While hasMore

        Return lstSingleGroups
    End Function
    ''' <summary>
    ''' Pages door groups the same way as getDoors, stopping at the first empty page.
    ''' </summary>
    Friend Function getDoorGroups() As List(Of DoorGroupValue)
        Dim singleGroupPage As DoorGroupValue()
        Dim lstSingleGroups As New List(Of DoorGroupValue)
        Dim hasMore As Boolean = True
        Dim currentPage As Integer = 0
        Dim myPageSize As Integer = Me.m_pagesize
        Do
            singleGroupPage = connection.GetDoorGroups(currentPage, myPageSize, True)
            If singleGroupPage.Length > 0 Then
                lstSingleGroups.AddRange(singleGroupPage)
            Else
                hasMore = False
            End If
            currentPage += m_pagesize
        Loop While hasMore
        Return lstSingleGroups
    End Function


    ''' <summary>
    ''' Pages users the same way as getDoors, with rangeTo set to Int32.MaxValue, and stops at the
    ''' first empty page.
    ''' </summary>
    Friend Function getUsers() As List(Of UserValueExt)
        Dim singlePageUsers As UserValueExt()
        Dim lstSinglePagedUsers As New List(Of UserValueExt)
        Dim myPageSize As Integer = Me.m_pagesize
        Dim hasMore As Boolean = True

        Dim rangeTo As Integer = Int32.MaxValue

        Dim currentPage As Integer = 0

        Do
            singlePageUsers =
                connection.GetUsers(Nothing, Nothing, currentPage, rangeTo, myPageSize, True, True, 1)

            If singlePageUsers.Length > 0 Then
                lstSinglePagedUsers.AddRange(singlePageUsers)
            Else
                hasMore = False
            End If
            currentPage += m_pagesize
        Loop While hasMore

        Return lstSinglePagedUsers
    End Function

    ''' <summary>
    ''' Downloads a user's photo chunk by chunk, appending each chunk until the service sets done.
    ''' The chunk size only presizes the buffer. The user number string must parse as an integer.
    ''' </summary>
    Friend Function GetPicture(ByVal userNumber As String) As Byte()
        Dim ret As Byte()
        Dim lastChunk As Integer = 0
        Dim done As Boolean = False

        Dim chunkSize As Integer = connection.GetChunkSize

        Dim chunks As New List(Of Byte)(chunkSize)

        ' retrieve the photo in chunks until there are no more
        Do
            Dim chunk As Byte() = connection.GetUserPhotoChunk(CInt(userNumber), lastChunk, done)
            chunks.AddRange(chunk)
        Loop Until done

        Try
            ret = chunks.ToArray
        Catch ex As Exception
            ret = Nothing
        End Try


        Return ret

    End Function

    ''' <summary>
    ''' Pages user groups the same way as getDoors, with no name filter, and stops at the first
    ''' empty page.
    ''' </summary>
    Friend Function getGroups() As List(Of UserGroupValue)
        Dim singleGroupPage As UserGroupValue()
        Dim lstAllGroups As New List(Of UserGroupValue)
        Dim pagesize As Integer = Me.m_pagesize
        Dim hasMore As Boolean = True
        Dim currentpage As Integer = 0

        Do
            singleGroupPage = connection.GetUserGroups(Nothing, currentpage, pagesize, True)

            If singleGroupPage.Length > 0 Then
                lstAllGroups.AddRange(singleGroupPage)
            Else
                hasMore = False
            End If
            currentpage += m_pagesize
        Loop While hasMore
        Return lstAllGroups
    End Function

    Friend Function getTimezone(timezoneID As Integer) As TimeZoneValue
        Return connection.GetTimeZone(timezoneID, False)
    End Function
    ''' <summary>
    ''' Pages a global door's logs between the two times, stopping at the first empty page. The
    ''' window times are handed over unconverted.
    ''' </summary>
    Friend Function getLogsPerDoor(doorId As Integer, startDate As DateTime, endDate As DateTime) As List(Of LogValueExt)
        Dim singleActivityPage As LogValueExt()
        Dim lstAllActivities As New List(Of LogValueExt)
        Dim pagesize As Integer = Me.m_pagesize
        Dim hasMore As Boolean = True
        Dim currentPage As Integer = 0

        Do
            singleActivityPage = connection.GetLogsOfGlobalDoor(startDate, endDate, doorId, currentPage, pagesize, True)
            If singleActivityPage.Length > 0 Then
                lstAllActivities.AddRange(singleActivityPage)
            Else
                hasMore = False
            End If
            currentPage += m_pagesize
        Loop While hasMore
        Return lstAllActivities
    End Function
    ''' <summary>
    ''' Asks for last-location tracking from local midnight today until now. The remaining fixed
    ''' arguments request a single reply of up to Integer.MaxValue entries, which is why
    ''' UpdateUsersOccupancy runs only one page.
    ''' </summary>
    Friend Function getOccupancy() As UserTrackValueExt()
        Dim todaysDate As DateTime = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 0, 0, 0)
        Return connection.GetLogsOfUserTracking(CUInt(UserTrackingReportType.LastLocation), todaysDate, DateTime.Now, 0, False, False, 0, False, False, 0, Integer.MaxValue, False, 0)
    End Function

End Class


End Namespace
