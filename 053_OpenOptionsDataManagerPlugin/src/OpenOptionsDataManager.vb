' Synchronises data from a remote door, badge and zone service into local tables. Each step
' fetches raw records, maps each one into a BaseData object, compares the result with stored
' records to find deletions, and raises removal and update events. SetSettings must run first,
' because it copies the settings hashtable into the address, key, paging, group and sync-marker
' fields that every later call reads. The full and partial update sequences run their steps in a
' fixed order, and each step runs only if every earlier one succeeded. The last_sync marker is
' saved only when the whole sequence succeeds, and last_event only when an activity pass succeeds.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Reflection.Emit
Imports System.Windows.Forms.VisualStyles.VisualStyleElement


Imports DataManagerBase
Imports DataManagerBase.modDataManagerEnums
Imports OpenOptions.dnaFusion.Flex.Client
Imports OpenOptions.dnaFusion.Flex.V1

Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Forms
Imports System.Net.Http
Imports Microsoft.VisualBasic.Logging
Imports System.Web.Security

Partial Public Class OpenOptionsDataManager
    Inherits DataManagerBase.cBaseDataManager

    ''' <summary>
    ''' Service address read from the "APIAddress" setting, and empty until SetSettings finds that
    ''' key.
    ''' </summary>
    Private m_Address As String = ""
    Private m_APIKey As String = ""
    Private m_NecessaryFunctions As String() = {"FlexV1_Hardware.FindDoor", "FlexV1.RetrieveCompanies"}
    ''' <summary>
    ''' Start time of the last full or partial run in which every step succeeded, persisted under
    ''' "last_sync"; the value is taken before any fetching begins.
    ''' </summary>
    Private m_dtlastSync As DateTime
    Private m_liSites As New List(Of Integer)
    Private m_oSyncLock As New Object

    Private m_liwiControllers As New List(Of ItemWithID)
    ''' <summary>
    ''' Stays -1 until "last_event" is loaded, and is written back to settings and raised after
    ''' every successful activity pass.
    ''' </summary>
    Private m_iLastExternalEvent As Integer = -1
    ''' <summary>
    ''' Group ids parsed from the comma-separated "GroupIds" setting and rebuilt from scratch on
    ''' every SetSettings call.
    ''' </summary>
    Private m_lsGroupsToPull As New List(Of String)
    Private m_sUserSearchCriteria As String = ""
    Private m_bUseActive As Boolean = False
    Private m_htCustomFields As New Hashtable

    Private m_EventReciever As IFlexV1_Events_Async = Nothing
    ''' <summary>
    ''' Created lazily by StartEventReceiver and kept for later calls, so configuration happens only
    ''' while it is inactive.
    ''' </summary>
    Private EventReceiver As FlexEventReceiver = Nothing

    ''' <summary>
    ''' Defaults of 2 and 1 apply until the "RecordsPerThread" and "ReportRecordsPer" settings
    ''' override them.
    ''' </summary>
    Private m_iRecordsPerThread As Integer = 2
    Private m_iIncrementRecords As Integer = 1
    Private m_bUseCredential As Boolean = True
    Private m_bSendCredential As Boolean = True
    Private m_ohtsResponses As New Object
    Private m_htsResponses As New Hashtable
    Private m_olbd As New Object
    Private m_lbd As New List(Of BaseData)
    Private m_olstThreads As New Object
    Private m_lstThreads As New List(Of BackgroundWorkerWithID)
    Private m_iTotal As Integer

    Public Overrides Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE
        Return DATAMANAGER_TYPE.OPEN_OPTIONS
    End Function
    Public Sub New()
        MyBase.New()
    End Sub
    Public Overrides Function GetSettings() As Hashtable
        Return m_htSettings
    End Function
    ''' <summary>
    ''' Checks the connection through ConnectToAPI and appends its message on a new line, so sErr
    ''' gains a line break even when the message is empty.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Dim sTemp As String = ""
        Dim bRes As Boolean = ConnectToAPI(sTemp)
        sErr &= vbNewLine & sTemp

        Return bRes
    End Function
    ''' <summary>
    ''' The base call runs first because every read below uses m_htSettings; a missing key leaves
    ''' the field at its earlier value or default, except the group list, which is always cleared.
    ''' </summary>
    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As cDb)
        MyBase.SetSettings(ht, dbConn)

        If m_htSettings.Contains("APIAddress") Then
            m_Address = CType(m_htSettings("APIAddress"), String)
        End If
        If m_htSettings.Contains("APIKey") Then
            m_APIKey = CType(m_htSettings("APIKey"), String)
        End If
        ' CType uses Visual Basic conversion, so a stored string such as "5" becomes the integer
        ' 5, while a non-numeric value throws out of SetSettings.
        If m_htSettings.Contains("RecordsPerThread") Then
            m_iRecordsPerThread = CType(m_htSettings("RecordsPerThread"), Integer)
        End If
        If m_htSettings.Contains("ReportRecordsPer") Then
            m_iIncrementRecords = CType(m_htSettings("ReportRecordsPer"), Integer)
        End If
        If m_htSettings.Contains("UseCredential") Then
            m_bUseCredential = CType(m_htSettings("UseCredential"), Boolean)
        End If
        If m_htSettings.Contains("SendCredential") Then
            m_bSendCredential = CType(m_htSettings("SendCredential"), Boolean)
        End If

        m_lsGroupsToPull.Clear()
        If m_htSettings.Contains("GroupIds") Then
            ' For "12,34," Split gives "12", "34" and "", and the empty piece is skipped, leaving
            ' two group ids.
            Dim sGroupIds As String() = m_htSettings("GroupIds").ToString().Split(","c)
            If sGroupIds.Length > 0 Then
                For Each sID In sGroupIds
                    If (Not String.IsNullOrEmpty(sID)) Then
                        m_lsGroupsToPull.Add(sID.Trim())
                    End If
                Next
            End If
        End If

        If m_htSettings.Contains("UserSearchCriteria") Then
            m_sUserSearchCriteria = CType(m_htSettings("UserSearchCriteria"), String)
        End If
        If m_htSettings.Contains("PullActive") Then
            m_bUseActive = CType(m_htSettings("PullActive"), Boolean)
        End If


        If m_htSettings.Contains("last_sync") Then
            m_dtlastSync = CType(m_htSettings("last_sync"), DateTime)
        End If

        If m_htSettings.Contains("sites") Then
            ' CType on a List does not copy, so this field and the settings hashtable hold the
            ' same list object.
            m_liSites = CType(m_htSettings("sites"), List(Of Integer))
        End If

        If m_htSettings.ContainsKey("CustomFields") Then
            m_htCustomFields = DirectCast(m_htSettings("CustomFields"), Hashtable)
        End If

        If m_htSettings.Contains("last_event") Then
            m_iLastExternalEvent = CType(m_htSettings("last_event"), Integer)
        End If
    End Sub
    Public Overrides Function ShowSettingsForm() As DialogResult
        Dim frm As New frmOpenOptionsDataManager

        Return frm.ShowFrm(m_htSettings, g_dbConn)
    End Function
    Public Overrides Sub StartWatchingTables()
        MyBase.StartWatchingTables()
    End Sub

    ''' <summary>
    ''' Configures and subscribes only when the receiver is not already active, so repeated calls
    ''' never register the callback twice; the handler is set before Subscribe and StartListening so
    ''' no event arrives without it.
    ''' </summary>
    Private Sub StartEventReceiver(sAddress As String)
        If EventReceiver Is Nothing Then
            EventReceiver = New FlexEventReceiver
        End If
        If EventReceiver.Active = False Then
            EventReceiver.ApiKey = m_APIKey
            EventReceiver.ServiceUrl = sAddress
            EventReceiver.SubscribeTo = 2
            EventReceiver.OnEvent = New DNAFusionEventHandler(AddressOf EventCallback)
            EventReceiver.Subscribe()
            EventReceiver.StartListening()
        End If
    End Sub

    Public Overrides Sub StopWatchingTables()
        MyBase.StopWatchingTables()


    End Sub

    ''' <summary>
    ''' Ignores any payload that is not a DNAFusionEvent, maps the payload to at most one last-zone
    ''' record, and raises it as a one-item list.
    ''' </summary>
    Private Sub EventCallback(o As Object)
        If TypeOf (o) Is DNAFusionEvent Then
            RaiseLoggedEvent($"Event From Server", LOG_TYPE.INFORMATION)
            Dim ev As DNAFusionEvent = CType(o, DNAFusionEvent)

            Dim ulz As UserLastZoneData = MapUserLastZone(o, Nothing)

            ' MapUserLastZone can return Nothing, and then nothing is raised.
            If ulz IsNot Nothing Then
                Dim sEvents As New List(Of BaseData)
                sEvents.Add(ulz)

                RaiseUsersLastZoneUpdated(sEvents, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sending and receiving activities are controlled by separate flags and can both run in one
    ''' call; the function returns True even when the receiving pass fails, which shows only in the
    ''' log.
    ''' </summary>
    Public Overrides Function UpdateActivities(sender As Object) As Boolean
        RaiseLoggedEvent($"Activity Update Begin: {Now.ToLongTimeString}", LOG_TYPE.INFORMATION)

        If m_bActivitiesToDM Then
            SendXPressEntryActivitiesToDM(sender)
        End If

        If m_bActivitiesFromDM Then
            ' Uses the lookup-mapper form, so MapEvents gets an open connection; no delete
            ' callback is passed, which is allowed only because UpdateGenericTable skips deletion
            ' for "badge_activities".
            Dim bSuccess As Boolean = UpdateGenericTable(AddressOf GetDNAEvents, "badge_activities", Nothing, AddressOf MapEvents, Sub(a0) RaiseUsersLastZoneUpdated(a0, False), Nothing)

            If bSuccess Then
                m_htSettings("last_event") = m_iLastExternalEvent
                RaiseTableStateChangedFromDataManager("last_event", m_iLastExternalEvent)
            End If

            If bSuccess Then
                RaiseLoggedEvent($"Successfully Updated XPE Users Last Zones: {Now.ToLongTimeString}", LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent($"Failed to Update XPE Users Last Zones: {Now.ToLongTimeString}", LOG_TYPE.CRITICAL)
            End If
        End If

        RaiseLoggedEvent($"Activity Update Finish: {Now.ToLongTimeString}", LOG_TYPE.INFORMATION)

        Return True
    End Function
    ''' <summary>
    ''' Runs companies, zones, doors and readers, users, badges, access groups, group members and
    ''' pictures in that order; the first failure skips all later steps and leaves last_sync
    ''' unchanged. Unlike the full run, it skips time zones and group readers.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
        Dim bSuccess As Boolean = True
        Dim tLastSync As DateTime

        RaiseLoggedEvent($"Partial Table Update Begin: {Now.ToLongTimeString}", LOG_TYPE.INFORMATION)

        ' The timestamp is taken before any fetching, so the saved marker is the run's start time
        ' rather than its end.
        tLastSync = System.DateTime.Now

        RaiseLoggedEvent($"Getting latest controllers", LOG_TYPE.INFORMATION)

        ' Sites and controllers are refreshed on every run, and their outcome does not affect
        ' bSuccess.
        FillSites()
        FillControllers()

        ' Update Companies
        If bSuccess Then
            bSuccess = UpdateGenericTable(AddressOf GetCompanies, "companies", AddressOf MapCompanies, Nothing, AddressOf RaiseCompaniesUpdated, AddressOf RaiseCompaniesRemoved)
        End If

        If bSuccess Then
            bSuccess = UpdateGenericTable(AddressOf GetZones, "zones", AddressOf MapZone, Nothing, AddressOf RaiseZonesUpdated, AddressOf RaiseZonesRemoved)
        End If

        If bSuccess Then
            bSuccess = UpdateDoorsAndReaders()
        End If

        ' Starts as Nothing; UpdateUsers creates the list through its ByRef parameter and fills it
        ' with the changed users, so group-member and picture updates cover only those users.
        Dim lsUsers As List(Of BaseData) = Nothing

        If bSuccess Then
            bSuccess = UpdateUsers(True, lsUsers)
        End If

        If bSuccess Then
            bSuccess = UpdateBadges(True)
        End If

        If bSuccess Then
            bSuccess = UpdateAccessGroups()
        End If

        If bSuccess Then
            Dim sErr As String = ""
            bSuccess = UpdateGroupsUsers(sErr, lsUsers)
        End If

        If bSuccess Then
            Dim sErr As String = ""
            bSuccess = UpdatePictures(sErr, lsUsers)
        End If

        If bSuccess Then
            m_dtlastSync = tLastSync

            m_htSettings("last_sync") = m_dtlastSync
            RaiseTableStateChangedFromDataManager("last_sync", m_dtlastSync)
        End If

        RaiseLoggedEvent($"Partial Table Update Finish: {Now.ToLongTimeString}", LOG_TYPE.INFORMATION)

        Return bSuccess
    End Function
    ''' <summary>
    ''' Full run: same sequence as the partial run, plus time zones and group readers, with users
    ''' and badges fetched in full. Passing Nothing to the group and picture steps means no user
    ''' list limits them.
    ''' </summary>
    Public Overrides Function UpdateTables(sender As Object) As Boolean
        Dim bSuccess As Boolean = True
        Dim tLastSync As DateTime

        RaiseLoggedEvent($"Full Table Update Begin: {Now.ToLongTimeString}", LOG_TYPE.INFORMATION)

        tLastSync = System.DateTime.Now

        RaiseLoggedEvent($"Getting latest controllers", LOG_TYPE.INFORMATION)

        FillSites()
        FillControllers()

        ' Update Companies
        If bSuccess Then
            bSuccess = UpdateGenericTable(AddressOf GetCompanies, "companies", AddressOf MapCompanies, Nothing, AddressOf RaiseCompaniesUpdated, AddressOf RaiseCompaniesRemoved)
        End If

        If bSuccess Then
            bSuccess = UpdateGenericTable(AddressOf GetZones, "zones", AddressOf MapZone, Nothing, AddressOf RaiseZonesUpdated, AddressOf RaiseZonesRemoved)
        End If

        If bSuccess Then
            bSuccess = UpdateDoorsAndReaders()
        End If

        If bSuccess Then
            bSuccess = UpdateUsers()
        End If

        If bSuccess Then
            bSuccess = UpdateBadges(False)
        End If

        If bSuccess Then
            bSuccess = UpdateTimeZones()
        End If

        If bSuccess Then
            bSuccess = UpdateAccessGroups()
        End If

        If bSuccess Then
            Dim sErr As String = ""
            bSuccess = UpdateGroupsReaders(sErr, Nothing)
        End If

        If bSuccess Then
            Dim sErr As String = ""
            bSuccess = UpdateGroupsUsers(sErr, Nothing)
        End If

        If bSuccess Then
            Dim sErr As String = ""
            bSuccess = UpdatePictures(sErr, Nothing)
        End If

        If bSuccess Then
            m_dtlastSync = tLastSync

            m_htSettings("last_sync") = m_dtlastSync
            RaiseTableStateChangedFromDataManager("last_sync", m_dtlastSync)
        End If

        RaiseLoggedEvent($"Full Table Update Finish: {Now.ToLongTimeString}", LOG_TYPE.INFORMATION)

        Return bSuccess
    End Function
    ''' <summary>
    ''' Only users and badges are handled; any other list leaves the result False. Badges are always
    ''' fetched with the partial flag, and only the partial users branch advances last_sync.
    ''' </summary>
    Public Overrides Function UpdateSingleTable(sender As Object, ByVal listName As LISTS, ByVal bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean
        Dim bSuccess As Boolean = False
        Dim lsUpdatedUsers As List(Of BaseData) = Nothing

        Select Case listName
            Case LISTS.users

                ' Mirrors the user part of UpdatePartialTables: users, badges, group members, then
                ' pictures, with each step gated on the one before it.
                If bPartial Then
                    Dim tLastSync As DateTime = System.DateTime.Now

                    bSuccess = UpdateUsers(True, lsUpdatedUsers)
                    If bSuccess Then
                        bSuccess = UpdateBadges(True)
                    End If

                    If bSuccess Then
                        Dim sTemp As String = ""
                        bSuccess = UpdateGroupsUsers(sTemp, lsUpdatedUsers)
                    End If

                    If bSuccess Then
                        Dim sTemp As String = ""
                        bSuccess = UpdatePictures(sTemp, lsUpdatedUsers)
                    End If

                    If bSuccess Then
                        m_dtlastSync = tLastSync

                        m_htSettings("last_sync") = m_dtlastSync
                        RaiseTableStateChangedFromDataManager("last_sync", m_dtlastSync)
                    End If
                Else
                    ' The full users branch updates users only, so badges, group members, pictures
                    ' and last_sync stay unchanged.
                    bSuccess = UpdateUsers(False, lsUpdatedUsers)
                End If
            Case LISTS.badges
                bSuccess = UpdateBadges(True)
        End Select

        Return bSuccess
    End Function

    ''' <summary>
    ''' Fetches raw items through GetDataFunction and maps each one, using the lookup mapper with an
    ''' open connection when one is given and the plain mapper otherwise; items mapped to Nothing
    ''' are dropped. A Nothing fetch result or any exception counts as failure, and an empty list
    ''' counts as success.
    ''' </summary>
    Private Function UpdateGenericTable(ByVal GetDataFunction As GetDataDelegate, ByVal sXPETableName As String, ByVal mapDataFunction As BaseDataDelegateMapData, ByVal mapRelatedDataFunction As BaseDataLookupTableDelegateMapData, ByVal updatedFunction As DelegateRecordsUpdated, ByVal deletedFunction As DelegateRecordDeleted) As Boolean
        Dim bSuccess As Boolean = True
        Dim lsRecords As New List(Of BaseData)
        Dim lsDeleteRecords As New List(Of BaseData)
        Dim dbConn As DbConnection = Nothing

        Try
            Dim lsData As List(Of Object) = Nothing

            If GetDataFunction IsNot Nothing Then lsData = GetDataFunction.Invoke()


            If lsData IsNot Nothing Then
                ' A connection is opened only when the lookup mapper is used and there is at least
                ' one item, so a plain mapper always receives no connection.
                If mapRelatedDataFunction IsNot Nothing AndAlso lsData.Count > 0 Then
                    ' This function will return the database connection needed for the lookup table.
                    dbConn = g_dbConn.CreateDbConnection("")
                    dbConn.Open()
                End If

                For Each l In lsData
                    Dim bd As BaseData = Nothing

                    If mapRelatedDataFunction IsNot Nothing Then
                        bd = mapRelatedDataFunction.Invoke(l, dbConn)
                    Else
                        bd = mapDataFunction.Invoke(l)
                    End If

                    If bd IsNot Nothing Then
                        lsRecords.Add(bd)
                    End If
                Next
            Else
                bSuccess = False
            End If
        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent("Failed to update " & sXPETableName & ". " & ex.Message, LOG_TYPE.CRITICAL)
        Finally
            ' The connection is closed before any events are raised, so event handlers never run
            ' while it is still held.
            If dbConn IsNot Nothing Then
                If dbConn.State = ConnectionState.Open Then dbConn.Close()
                dbConn.Dispose()
                dbConn = Nothing
            End If
        End Try

        ' Deletions and updates are raised only after the whole fetch and mapping succeed, so a
        ' failed run raises neither.
        If bSuccess Then
            'Keep the delete functionality here until server is updated.
            If sXPETableName <> "badge_activities" Then
                lsDeleteRecords = GetDeletedRecords(sXPETableName, lsRecords, True, Nothing)

                If lsDeleteRecords.Count > 0 Then
                    deletedFunction.Invoke(lsDeleteRecords)
                End If
            End If

            ' Updates are raised after removals.
            If lsRecords.Count > 0 Then updatedFunction.Invoke(lsRecords)
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Mapped users are appended to lUsers, so the caller's list receives them; a list passed in
    ''' already holding items keeps those items too.
    ''' </summary>
    Private Function UpdateUsers(Optional ByVal bPartial As Boolean = False, Optional ByRef lUsers As List(Of BaseData) = Nothing) As Boolean
        Dim bSuccess As Boolean = True

        If lUsers Is Nothing Then lUsers = New List(Of BaseData)

        Dim deletedUsers As New List(Of BaseData)
        Dim deletedAdmins As New List(Of BaseData)
        Dim lsAccessGroups As New List(Of BaseData)
        Dim dbConn As DbConnection = Nothing

        Try
            Dim lsData As List(Of Object) = Nothing

            lsData = GetUsers(bPartial)

            If lsData IsNot Nothing Then
                ' This function will return the database connection needed for the lookup table.
                If lsData.Count > 0 Then
                    dbConn = g_dbConn.CreateDbConnection("")
                    dbConn.Open()
                End If

                For Each l In lsData
                    Dim bd As BaseData = Nothing

                    bd = MapUser(l, dbConn)

                    If bd IsNot Nothing Then
                        lUsers.Add(bd)
                    End If
                Next

                ' Only a full fetch is compared with stored users for deletions; a partial fetch
                ' never removes users.
                If Not bPartial Then
                    deletedUsers = GetDeletedRecords("users", lUsers, True, Nothing)

                    If deletedUsers.Count > 0 Then
                        RaiseUsersRemoved(deletedUsers)
                    End If
                End If

                If lUsers.Count > 0 Then
                    RaiseUsersUpdated(lUsers, Nothing)
                End If
            Else
                bSuccess = False
            End If
        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent($"Failed to update users: {ex.Message}", LOG_TYPE.CRITICAL)
        Finally
            If dbConn IsNot Nothing Then
                If dbConn.State = ConnectionState.Open Then dbConn.Close()
                dbConn.Dispose()
                dbConn = Nothing
            End If
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Same fetch, map, delete-check and raise pattern as UpdateUsers, applied to credentials. An
    ''' exception here only turns the result False and writes nothing to the log.
    ''' </summary>
    Private Function UpdateBadges(Optional bPartial As Boolean = False) As Boolean
        Dim bSuccess As Boolean = True

        Dim lsBadgeRecords As New List(Of BaseData)
        Dim deletedBadges As New List(Of BaseData)
        Dim lsAccessGroups As New List(Of BaseData)
        Dim lsUsers As New List(Of BaseData)
        Dim dbConn As DbConnection = Nothing

        Try
            Dim badgeList As List(Of Object) = Nothing

            badgeList = GetCredentials(bPartial)

            If badgeList IsNot Nothing Then
                ' This function will return the database connection needed for the lookup table.
                If badgeList.Count > 0 Then
                    dbConn = g_dbConn.CreateDbConnection("")
                    dbConn.Open()
                End If

                For Each l In badgeList
                    Dim bd As BaseData = Nothing

                    bd = MapCredentials(l, dbConn)

                    If bd IsNot Nothing Then
                        lsBadgeRecords.Add(bd)
                    End If
                Next

                ' As with users, removals are computed only on a full fetch.
                If Not bPartial Then
                    deletedBadges = GetDeletedRecords("badges", lsBadgeRecords, True, Nothing)

                    If deletedBadges.Count > 0 Then
                        RaiseBadgesRemoved(deletedBadges)
                    End If
                End If

                If lsBadgeRecords.Count > 0 Then
                    RaiseBadgesUpdated(lsBadgeRecords)
                End If
            Else
                bSuccess = False
            End If
        Catch ex As Exception
            bSuccess = False
        Finally
            If dbConn IsNot Nothing Then
                If dbConn.State = ConnectionState.Open Then dbConn.Close()
                dbConn.Dispose()
                dbConn = Nothing
            End If
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Works in two phases. Schedules are mapped and raised as time zones first; then each kept
    ''' schedule is expanded into interval records, which are compared and raised after the
    ''' connection closes. If the interval phase throws, the time zone events have already gone out
    ''' and no interval events follow.
    ''' </summary>
    Private Function UpdateTimeZones() As Boolean
        Dim bSuccess As Boolean = True
        Dim lsUpdatedTimeZones As New List(Of BaseData)
        Dim lsDeletedTimeZones As New List(Of BaseData)
        Dim lsUpdatedTimeZoneIntervals As New List(Of BaseData)
        Dim lsDeletedTimeZoneIntervals As New List(Of BaseData)
        Dim dbConn As DbConnection = Nothing

        Try
            Dim lsData As List(Of Object) = Nothing

            lsData = GetTimeZones()

            If lsData IsNot Nothing Then
                ' This function will return the database connection needed for the lookup table.
                dbConn = g_dbConn.CreateDbConnection("")
                dbConn.Open()

                Dim dictTimeZoneById As New Hashtable()
                For Each oTimeZone In lsData
                    Dim bd As BaseData = Nothing
                    Dim sName As String = ""
                    bd = MapTimeZones(oTimeZone, sName)

                    If bd IsNot Nothing Then
                        ' Keyed by the name that MapTimeZones returns; if two schedules map to the
                        ' same name, both records are raised, but only the later schedule's
                        ' intervals are expanded.
                        dictTimeZoneById(sName) = oTimeZone
                        lsUpdatedTimeZones.Add(bd)
                    End If
                Next

                lsDeletedTimeZones = GetDeletedRecords("timezones", lsUpdatedTimeZones, True, Nothing)
                If lsDeletedTimeZones.Count > 0 Then
                    RaiseTimezonesRemoved(lsDeletedTimeZones)
                End If
                If lsUpdatedTimeZones.Count > 0 Then
                    RaiseTimezonesUpdated(lsUpdatedTimeZones)
                End If

                ' This table is shared by all schedules in the pass and passed to
                ' GetTimeZoneInterval on each call.
                Dim dictTZIntervalsById As New Hashtable()
                ' Hashtable enumeration order is not defined, so intervals are collected in no
                ' fixed order relative to the source.
                For Each oTimeZone As DictionaryEntry In dictTimeZoneById
                    Dim oDNAIntervals As DNATimeSchedule = CType(oTimeZone.Value, DNATimeSchedule)
                    Dim oTimeZoneIntervals As DNATimeSchedule = GetTimeZoneInterval(oDNAIntervals, dictTZIntervalsById)
                    Dim lsTimeZoneIntervals As List(Of BaseData) = MapTimeZoneIntervals(oTimeZoneIntervals, dbConn)
                    For Each tzi In lsTimeZoneIntervals
                        If tzi IsNot Nothing Then
                            lsUpdatedTimeZoneIntervals.Add(tzi)
                        End If
                    Next
                Next
            Else
                bSuccess = False
            End If
        Catch ex As Exception
            bSuccess = False
        Finally
            If dbConn IsNot Nothing Then
                If dbConn.State = ConnectionState.Open Then dbConn.Close()
                dbConn.Dispose()
                dbConn = Nothing
            End If
        End Try

        ' The deletion check needs the complete interval list from every schedule, so it runs only
        ' after the loop finishes and only on success.
        If bSuccess Then
            lsDeletedTimeZoneIntervals = GetDeletedRecords("timezone_intervals", lsUpdatedTimeZoneIntervals, True, Nothing)
            If lsDeletedTimeZoneIntervals.Count > 0 Then
                RaiseTimezoneIntervalsRemoved(lsDeletedTimeZoneIntervals)
            End If
            If lsUpdatedTimeZoneIntervals.Count > 0 Then
                RaiseTimezoneIntervalsUpdated(lsUpdatedTimeZoneIntervals)
            End If
        End If

        Return bSuccess
    End Function
End Class
