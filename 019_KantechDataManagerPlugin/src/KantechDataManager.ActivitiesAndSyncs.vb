Imports System.Data.Common
Imports System.Data.SqlClient
Imports Advantage.Data.Provider
Imports System.Net.Mail
Imports Ralvaria.Models
Imports Ralvaria.Utilities.modGeneral
Imports System.Xml.Linq
Imports System.Xml.Serialization
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Ralvaria.Utilities
Imports DataManagerBase.modDataManagerEnums

Partial Public Class KantechDataManager
    Inherits DataManagerBase.cBaseDataManager

#Region "Member Variables"

#End Region

#Region "Kantech Specific Code"

    Private Function ProcessKantechActivitiesThroughDB() As Boolean

        ' Changes the function for Kantech to run through the entire vwArchive table during the Activity Smartlink sync 
        ' Act as worker function which is called as part of base class

        ' Function Called By: UpdateActivities & UpdateOccupancy 
        ' Calls: mapActivities()

        ' Inputs: None
        ' Output: boolean
        '-------------------------------------------------------------------------------------

        ' set lowest reasonable date
        Dim dtEarliest As DateTime = DateTime.Now.AddDays(-1)

        ' dtEarliest ends up as the later of the watermark and one day ago, so a single run reads
        ' at most one day of archive.
        Dim bSuccess As Boolean = True
        Dim sErr As String = ""
        Dim lObjects As New List(Of BaseData)

        Dim dbODBC As DbConnection = Nothing

        Dim adsCon As AdsConnection = Nothing
        Dim adsCmd As AdsCommand = Nothing
        Dim adsAdapter As AdsDataAdapter = Nothing

        ' Check to make sure our last ODBC sync value is not older than one day
        If (m_dtLastActivity > dtEarliest) Then

            ' If not, use our last ODBC sync value to only retrieve new data
            dtEarliest = m_dtLastActivity

        End If

        ' An empty or blank connection string returns False before any query and leaves
        ' last_activity unchanged.
        If String.IsNullOrEmpty(Me.m_sODBCConnStr.Trim()) Then

            RaiseLoggedEvent("ODBC Connection String not configured", Ralvaria.Utilities.Logging.LOG_TYPE.Debug)
            Return False

        Else
            Dim dtArchive As DataTable = Nothing

            Try

                ' Instantiate connection
                adsCon = New AdsConnection(Me.m_sODBCConnStr)

                ' Build Query String
                Dim sQuery As String = String.Format(Me.m_sActivitySQL, Format$(dtEarliest, "yyyy-MM-dd HH:mm:ss"))
                RaiseLoggedEvent("Activities Query: " & sQuery, Ralvaria.Utilities.Logging.LOG_TYPE.Debug)

                ' Instantiate Command object and assign connection
                adsCmd = New AdsCommand(sQuery, adsCon)
                adsAdapter = New AdsDataAdapter(adsCmd)

                ' Retrieve data
                dtArchive = New DataTable()
                adsAdapter.Fill(dtArchive)

            Catch ex As Exception

                ' A failed query is only logged. bSuccess stays True and the code still reaches
                ' the watermark step below.
                RaiseLoggedEvent("Failed to get data from vwArchive view: " & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.Error)

            Finally

                ' Close connection
                If Not adsCon Is Nothing Then

                    If adsCon.State <> ConnectionState.Closed Then

                        adsCon.Close()

                    End If

                    adsCon.Dispose()
                    adsCon = Nothing

                End If

                If Not adsCmd Is Nothing Then

                    adsCmd.Dispose()

                End If

                If Not adsAdapter Is Nothing Then

                    adsAdapter.Dispose()

                End If

            End Try

            ' Check if there was any data
            If Not dtArchive Is Nothing Then
                ' An empty result skips mapping and event raising but still lets the watermark
                ' advance.
                If dtArchive.Rows.Count > 0 Then

                    ' Loop through all the rows
                    Try

                        ' Open a connection to KPC database
                        dbODBC = g_dbConn.CreateDbConnection("")

                        ' One connection is shared by every KantechMapActivities call in the loop.
                        ' The Finally block closes it even if mapping throws.
                        dbODBC.Open()

                        Dim subParams As New Hashtable
                        Dim lsqlParams As New List(Of DbParameter)

                        ' SQL for finding external ids of readers
                        Dim sReaderSQL As String = "SELECT d.id as door_id, d.zone_1_id, d.zone_2_id, d.external_entry_reader_id, d.external_exit_reader_id, rExit.external_id as exit_external, rEntry.external_id as entry_external, rExit.id as exit_id, rEntry.id as entry_id FROM doors d LEFT JOIN readers rExit ON d.external_exit_reader_id = rExit.id LEFT JOIN readers rEntry ON d.external_entry_reader_id = rEntry.id WHERE d.deleted_at IS NULL"

                        ' Query the KPC Database
                        Dim dtReaders As DataTable = g_dbConn.GetDataTableBySQL(sReaderSQL, dbODBC, Nothing, sErr)

                        ' Builds a map from reader external id to zone id. An exit reader maps to
                        ' the door's zone_1 and an entry reader to zone_2. A reader used by
                        ' several doors keeps the zone from the last row read. When the joined
                        ' reader row is missing, the key becomes -1.
                        For Each drReader As DataRow In dtReaders.Rows

                            If NullToInteger(drReader("external_exit_reader_id"), -1) > 0 Then

                                If NullToInteger(drReader("zone_1_id"), -1) > 0 Then

                                    ' Keys are boxed Integers, so lookups must also use Integer
                                    ' keys. A Hashtable will not match a Long or String with the
                                    ' same value.
                                    subParams(NullToInteger(RemoveDMPrefix(NullToString(drReader("exit_external"), "")), -1)) = NullToInteger(drReader("zone_1_id"), -1)

                                End If

                            End If

                            If NullToInteger(drReader("external_entry_reader_id"), -1) > 0 Then

                                If NullToInteger(drReader("zone_2_id"), -1) > 0 Then

                                    subParams(NullToInteger(RemoveDMPrefix(NullToString(drReader("entry_external"), "")), -1)) = NullToInteger(drReader("zone_2_id"), -1)

                                End If

                            End If

                        Next

                        ' Loop through each row
                        For Each drEvent As DataRow In dtArchive.Rows

                            ' Set Activity Record 
                            Dim oActivity As BaseData = Me.KantechMapActivities(drEvent, dbODBC, subParams, dtEarliest)

                            ' Add to lObjects
                            If oActivity IsNot Nothing Then lObjects.Add(oActivity)

                        Next

                    Catch ex As Exception
                        ' A mapping exception stops the loop, but objects mapped before it are
                        ' still raised below.
                        RaiseLoggedEvent("Failed to map Activities: " & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.Error)

                    Finally

                        ' Close connection
                        If Not dbODBC Is Nothing Then

                            If dbODBC.State <> ConnectionState.Closed Then

                                dbODBC.Close()

                            End If

                            dbODBC.Dispose()
                            dbODBC = Nothing

                        End If
                    End Try




                End If

                ' Tell our data manager that new data is available
                ' If we have any objects to be uploaded, then raise the appropriate activity event
                If lObjects.Count > 0 Then
                    ' Activities take precedence. When both flags are set, only
                    ' RaiseActivitiesAdded fires and the zone update is not raised.
                    If m_bActivitiesFromDM Then
                        RaiseActivitiesAdded(lObjects)
                    ElseIf m_bPullOccupancy Then
                        RaiseUsersLastZoneUpdated(lObjects, False)
                    End If
                End If
            End If

            ' The watermark only moves forward here. Because dtEarliest was floored to one day
            ' ago, a watermark older than that jumps to the floor, so after a long gap events
            ' older than one day are not read.
            If dtEarliest > m_dtLastActivity Then

                m_dtLastActivity = dtEarliest
                m_htSettings("last_activity") = m_dtLastActivity
                RaiseTableStateChangedFromDataManager("last_activity", m_dtLastActivity)

            End If

            Return bSuccess

        End If

    End Function

    Private Function ProcessKantechActivitiesThroughAPI(bUseActivity As Boolean) As Boolean

        Dim bSuccess As Boolean = True
        Dim sErr As String = ""
        Dim lObjects As New List(Of BaseData)

        Dim sqlConn As DbConnection = Nothing
        Dim iMinID As Integer = -1
        Dim iReportID As Integer = -1

        ' Make sure last sync time is +- 8 hours
        If (m_dtLastActivity < DateTime.Now.AddMinutes(-1)) Then
            If (m_dtLastActivity < DateTime.Now.AddHours(-8)) Then
                m_dtLastActivity = DateTime.Now.AddHours(-8)
            End If
            Dim xReport As XElement = Me.KantechGetReportID(sErr, m_dtLastActivity, iReportID)
            If xReport IsNot Nothing Then
                iMinID = CInt(xReport.FirstNode.ToString)
            End If
        End If

        ' Create array of events
        Dim aEvents As New List(Of XElement)

        ' Page through events until they run out
        Dim bPagingComplete As Boolean = False
        ' The loop ends when bPagingComplete is set or a download fails. This code sets the flag
        ' only for a page with no SmartLinkDataRow elements.
        Do

            ' Our API/Smartlink doesn't handle well back-to-back calls
            Threading.Thread.Sleep(20)

            ' Download a page of events
            Dim iError As Integer = -1
            Dim xEvent As XElement = Me.DownloadEvents(sErr, iError)

            ' The smartlink gives us a goofy return code in iError and actually returns the string "error no. X" where X is the number
            ' so here is the only place we can tell we got a legitimate piece of info from the response
            ' if iError < 0 it means we actually got a successful data response - we just retrieve our entries in the final xml parse
            If Me.StatusIsValid(iError) AndAlso xEvent IsNot Nothing Then
                Try
                    ' Get the count in the XML
                    Dim iCountXML As Integer = xEvent.Elements("SmartLinkDataRow").Count
                    Me.RaiseLoggedEvent("Downloaded " & iCountXML & " events", Logging.LOG_TYPE.Debug)

                    ' If we returned zero rows - probably means there's nothing new to get
                    If xEvent.Elements("SmartLinkDataRow").Count = 0 Then
                        bPagingComplete = True
                    End If

                    For Each xRow As XElement In xEvent.Elements("SmartLinkDataRow")
                        ' Map our new Event to memory & add it to our list
                        Dim oActivity As BaseData = Me.KantechMapEvent(xRow, iMinID, sqlConn, bPagingComplete, bUseActivity)

                        ' Add to lObjects
                        If oActivity IsNot Nothing Then lObjects.Add(oActivity)

                    Next xRow

                Catch ex As Exception

                    ' A mapping exception marks the run failed but does not stop paging, so the
                    ' next page is still requested.
                    Me.RaiseLoggedEvent("Error in processKantechActivities: " & ex.Message, Ralvaria.Utilities.Logging.LOG_TYPE.Error)
                    bSuccess = False

                Finally

                    ' Close data connection
                    If sqlConn IsNot Nothing Then

                        If sqlConn.State <> ConnectionState.Closed Then

                            sqlConn.Close()

                        End If

                        sqlConn = Nothing

                    End If

                End Try

            Else
                Me.RaiseLoggedEvent("Failed to download Events: " & Me.GetSmartLinkErrorMessage(iError) & ". " & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.Error)
                bSuccess = False


                Exit Do

            End If

        Loop Until bPagingComplete

        ' If we have any objects to be uploaded, then raise the appropriate activity event
        If lObjects.Count > 0 Then
            ' Through the API, bUseActivity alone decides which event fires. m_bActivitiesFromDM
            ' and m_bPullOccupancy are not consulted here.
            If bUseActivity Then
                Me.RaiseActivitiesAdded(lObjects)
            Else
                ' When using smartlink not from activities, we can only pull occupancy information
                Me.RaiseUsersLastZoneUpdated(lObjects, False)
            End If
        End If

        ' On failure the watermark stays put, yet events from pages read before the failure were
        ' already raised above, so the next run can deliver them again. On success the watermark
        ' becomes the time paging finished, not the time of the newest event.
        If bSuccess Then
            m_dtLastActivity = DateTime.Now
            m_htSettings("last_activity") = m_dtLastActivity
            RaiseTableStateChangedFromDataManager("last_activity", m_dtLastActivity)
        End If

        Return bSuccess

    End Function

#End Region

#Region "Public Functions"

    Public Overrides Function UpdateOccupancy(sender As Object) As Boolean
        Dim bSuccess As Boolean = True

        RaiseLoggedEvent("Occupancy Update Begin: " & Now.ToLongTimeString, Logging.LOG_TYPE.ACTIONS)

        Try
            If m_bPullOccupancy Then

                If m_bUseAdvantageDataSource Then
                    ' The processing result is ignored. Only an exception makes this method return
                    ' False.
                    ProcessKantechActivitiesThroughDB()
                Else
                    ProcessKantechActivitiesThroughAPI(False)
                End If

            End If


        Catch ex As Exception

            bSuccess = False
            RaiseLoggedEvent("Error In Occupancy Sync: " & ex.Message, Logging.LOG_TYPE.Error)

        End Try

        If bSuccess Then
            RaiseLoggedEvent("Occupancy Pull Success: " & Now.ToLongTimeString, Logging.LOG_TYPE.ACTIONS)
        End If

        Return bSuccess

    End Function

    Public Overrides Function UpdateActivities(sender As Object) As Boolean

        Dim sErr As String = ""
        Dim bSuccess As Boolean = True

        RaiseLoggedEvent("Activity Update Begin: " & Now.ToLongTimeString, Logging.LOG_TYPE.ACTIONS)

        Try

            ' Processing below runs even when the session test fails. A failed test still makes
            ' the run report failure.
            bSuccess = TestSessionAndCreateIfNeeded(False, sErr)

            If m_bActivitiesFromDM = True Or m_bPullOccupancy Then

                If m_bUseAdvantageDataSource Then
                    ProcessKantechActivitiesThroughDB()
                Else
                    ' Through the API this always raises activities, even when only
                    ' m_bPullOccupancy is set.
                    ProcessKantechActivitiesThroughAPI(True)
                End If

            End If

        Catch ex As Exception

            bSuccess = False
            RaiseLoggedEvent("Error In Activity Sync: " & ex.Message, Logging.LOG_TYPE.Error)

        End Try

        If bSuccess Then
            RaiseLoggedEvent("Activity Success: " & Now.ToLongTimeString, Logging.LOG_TYPE.ACTIONS)
        Else
            RaiseLoggedEvent("Activity Failed.  Login Error: " & sErr & ". " & Now.ToLongTimeString, Logging.LOG_TYPE.Error)
        End If

        Return bSuccess

    End Function

    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean

        Dim sErr As String = ""
        Dim bSuccess As Boolean = True

        RaiseLoggedEvent("Partial Table Update Begin: " & Now.ToLongTimeString, Logging.LOG_TYPE.ACTIONS)

        Dim dtThisSync As DateTime = DateTime.MinValue
        ' Snapshot taken under the lock. It is written back only if it is later than the current
        ' value, so overlapping syncs cannot move last_sync backward.
        SyncLock m_oLastSync
            dtThisSync = m_dtLastSync
        End SyncLock

        Try

            bSuccess = TestSessionAndCreateIfNeeded(False, sErr)

            If bSuccess Then

                ' ** PLEASE RUN THIS FUNCTION FIRST!!! **
                bSuccess = Me.UpdateGenericTable(AddressOf Me.KantechGetSites, "companies", "LightComponentOfSite", _
                                                                AddressOf Me.KantechMapSites, Nothing, AddressOf Me.RaiseCompaniesUpdated, AddressOf Me.RaiseCompaniesRemoved)

            End If


            ' Need to to this here - We need this to create group readers AND user readers
            Dim lObjectsReaderDoor As New List(Of BaseData)
            ' Readers and doors run even in muster-only mode. Every later step depends on sites
            ' having run first.
            If bSuccess Then bSuccess = UpdateReadersAndDoors(lObjectsReaderDoor)

            ' Specifically get schedules and zone mappings first - we need these for the doors
            ' and later the user list
            Dim lObjectsSchedule As New List(Of BaseData)

            ' Muster-only mode skips schedules, timezone intervals, groups and group-reader links,
            ' but users are still updated.
            If Not m_bMusterTablesOnly Then
                If bSuccess Then bSuccess = UpdateSchedules(lObjectsSchedule)
                ' Update the Timezone Intervals
                If bSuccess Then bSuccess = UpdateTimezoneIntervals(lObjectsSchedule)

                ' This has to run before the user list
                ' Get the master group set and put them in a list here
                Dim lGroups As New List(Of BaseData)
                If bSuccess Then bSuccess = Me.UpdateGenericTable(AddressOf Me.KantechGetAccessLevels, _
                            "groups", "LightComponentOfAccessLevel", AddressOf Me.KantechMapGroups, Nothing, _
                            AddressOf Me.RaiseGroupsUpdated, AddressOf Me.RaiseGroupsRemoved, lGroups)

                ' This needs to run before the user list - and needs access to the group list
                ' Assigns Groups to Readers - requires group list and lObjectsReaderDoors
                If bSuccess Then bSuccess = Me.UpdateGroupsReaders(lGroups, lObjectsReaderDoor)
            End If

            ' Any failed step before this skips every later one, and last_sync then stays
            ' unchanged.
            If bSuccess Then bSuccess = Me.UpdateUsersPartial(sErr, dtThisSync)

        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent("Error In Partial Sync: " & ex.Message, Logging.LOG_TYPE.Error)
        End Try

        RaiseLoggedEvent("Full Table Update Finish: " & Now.ToLongTimeString, Logging.LOG_TYPE.ACTIONS)

        If bSuccess Then

            SyncLock m_oLastSync

                If dtThisSync > m_dtLastSync Then
                    m_dtLastSync = dtThisSync
                    m_htSettings("last_sync") = m_dtLastSync
                End If

            End SyncLock

            RaiseTableStateChangedFromDataManager("last_sync", m_dtLastSync)
        End If

        Return bSuccess

    End Function

    Public Overrides Function UpdateTables(sender As Object) As Boolean

        Dim sErr As String = ""
        Dim bSuccess As Boolean = True

        RaiseLoggedEvent("Full Table Update Begin: " & Now.ToLongTimeString, Logging.LOG_TYPE.ACTIONS)

        Dim dtThisSync As DateTime = DateTime.MinValue
        SyncLock m_oLastSync
            dtThisSync = m_dtLastSync
        End SyncLock

        Try

            bSuccess = TestSessionAndCreateIfNeeded(False, sErr)

            If bSuccess Then

                ' ** PLEASE RUN THIS FUNCTION FIRST!!! **
                bSuccess = Me.UpdateGenericTable(AddressOf Me.KantechGetSites, "companies", "LightComponentOfSite", _
                                                                AddressOf Me.KantechMapSites, Nothing, AddressOf Me.RaiseCompaniesUpdated, AddressOf Me.RaiseCompaniesRemoved)

            End If

            ' Need to to this here - We need this to create group readers AND user readers
            Dim lObjectsReaderDoor As New List(Of BaseData)
            If bSuccess Then bSuccess = UpdateReadersAndDoors(lObjectsReaderDoor)

            ' Same order and muster-only rule as the partial sync.
            If Not m_bMusterTablesOnly Then

                ' Specifically get schedules and zone mappings first - we need these for the doors
                ' and later the user list
                Dim lObjectsSchedule As New List(Of BaseData)

                If bSuccess Then bSuccess = UpdateSchedules(lObjectsSchedule)
                ' Update the Timezone Intervals
                If bSuccess Then bSuccess = UpdateTimezoneIntervals(lObjectsSchedule)

                ' This has to run before the user list
                ' Get the master group set and put them in a list here
                Dim lGroups As New List(Of BaseData)
                If bSuccess Then bSuccess = Me.UpdateGenericTable(AddressOf Me.KantechGetAccessLevels, _
                            "groups", "LightComponentOfAccessLevel", AddressOf Me.KantechMapGroups, Nothing, _
                            AddressOf Me.RaiseGroupsUpdated, AddressOf Me.RaiseGroupsRemoved, lGroups)

                ' This needs to run before the user list - and needs access to the group list
                ' Assigns Groups to Readers - requires group list and lObjectsReaderDoors
                If bSuccess Then bSuccess = Me.UpdateGroupsReaders(lGroups, lObjectsReaderDoor)

            End If

            ' This will update users and access groups
            If bSuccess Then bSuccess = Me.UpdateUsersAndAccessGroups(dtThisSync)


            ' The only reason why we want to sync pictures along with the full sync is so we
            ' don't automatically resync pictures later
            ' the user list to update badge IDs
            If bSuccess Then bSuccess = Me.UpdatePictures()

        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent("Error In Full Sync: " & ex.Message, Logging.LOG_TYPE.Error)
        End Try

        If bSuccess Then
            SyncLock m_oLastSync
                If dtThisSync > m_dtLastSync Then
                    m_dtLastSync = dtThisSync
                    m_htSettings("last_sync") = m_dtLastSync
                End If
            End SyncLock
            RaiseTableStateChangedFromDataManager("last_sync", m_dtLastSync)
        End If

        RaiseLoggedEvent("Full Table Update Finish: " & Now.ToLongTimeString, Logging.LOG_TYPE.ACTIONS)

        Return bSuccess

    End Function

    Public Overrides Function UpdateSingleTable(sender As Object, listName As DataManagerBase.modDataManagerEnums.LISTS, bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean

        ' The GetStatus result is overwritten by the session test below.
        Dim bSuccess As Boolean = GetStatus(sErr)
        Dim dtThisSync As DateTime = DateTime.MinValue
        SyncLock m_oLastSync
            dtThisSync = m_dtLastSync
        End SyncLock

        Try

            bSuccess = TestSessionAndCreateIfNeeded(False, sErr)

            ' Single-table runs enforce neither the site-first order nor m_bMusterTablesOnly, so
            ' the caller must order the calls.
            Select Case listName

                ' ** PLEASE RUN THIS FUNCTION FIRST!!! **

                Case LISTS.COMPANIES

                    If bSuccess Then bSuccess = Me.UpdateGenericTable(AddressOf Me.KantechGetSites, "companies", "LightComponentOfSite", _
                                                                 AddressOf Me.KantechMapSites, Nothing, AddressOf Me.RaiseCompaniesUpdated, AddressOf Me.RaiseCompaniesRemoved)

                Case LISTS.READERS, LISTS.DOORS

                    ' Need to to this here - We need this to create group readers AND user readers
                    Dim lObjectsReaderDoor As New List(Of BaseData)
                    If bSuccess Then bSuccess = UpdateReadersAndDoors(lObjectsReaderDoor)
                    ' Only this case sets oPreviousSyncData, returning the reader and door list to
                    ' the caller. Other cases leave it as passed.
                    oPreviousSyncData = lObjectsReaderDoor



                ' ZONES has no step of its own. It runs the schedule and interval updates.
                Case LISTS.ZONES, LISTS.TIMEZONES

                    ' Specifically get schedules and zone mappings first - we need these for the doors
                    ' and later the user list
                    Dim lObjectsSchedule As New List(Of BaseData)

                    If bSuccess Then bSuccess = UpdateSchedules(lObjectsSchedule)
                    ' Update the Timezone Intervals
                    If bSuccess Then bSuccess = UpdateTimezoneIntervals(lObjectsSchedule)

                ' Unlike the full and partial syncs, this does not link groups to readers.
                Case LISTS.GROUPS

                    ' This has to run before the user list
                    ' Get the master group set and put them in a list here
                    Dim lGroups As New List(Of BaseData)
                    If bSuccess Then bSuccess = Me.UpdateGenericTable(AddressOf Me.KantechGetAccessLevels, _
                                "groups", "LightComponentOfAccessLevel", AddressOf Me.KantechMapGroups, Nothing, _
                                AddressOf Me.RaiseGroupsUpdated, AddressOf Me.RaiseGroupsRemoved, lGroups)

                Case LISTS.USERS

                    ' Re-read right before use to pick up a last_sync written by another sync
                    ' since entry.
                    SyncLock m_oLastSync
                        dtThisSync = m_dtLastSync
                    End SyncLock

                    If bPartial Then
                        If bSuccess Then bSuccess = Me.UpdateUsersPartial(sErr, dtThisSync)
                    Else
                        If bSuccess Then bSuccess = Me.UpdateUsersAndAccessGroups(dtThisSync)
                    End If

                Case LISTS.PICTURES
                    If bSuccess Then bSuccess = Me.UpdatePictures()

                Case Else

                    ' An unsupported list returns False with a message in sErr and never touches
                    ' last_sync.
                    bSuccess = False
                    sErr = "Single Table Update not supported for " & listName.ToString

            End Select

            If bSuccess Then
                SyncLock m_oLastSync
                    If dtThisSync > m_dtLastSync Then
                        m_dtLastSync = dtThisSync
                        m_htSettings("last_sync") = m_dtLastSync
                    End If
                End SyncLock
                RaiseTableStateChangedFromDataManager("last_sync", m_dtLastSync)
            End If

        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent("Error In Single Table Sync: " & ex.Message, Logging.LOG_TYPE.Error)
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Builds sDate as yyyyMMdd and sTime as 24-hour HH:mm, or HH:mm:ss with bIncludeSeconds. Month
    ''' 3, day 7, hour 9 and minute 5 give "0307" and "09:05". The year is not padded.
    ''' </summary>
    Private Sub GetFormattedDatetimeString(dt As DateTime, ByRef sTime As String, ByRef sDate As String, bIncludeSeconds As Boolean)
        Dim sM As String = IIf(dt.Month.ToString.Length = 1, "0" & dt.Month, dt.Month)
        Dim sD As String = IIf(dt.Day.ToString.Length = 1, "0" & dt.Day, dt.Day)
        sDate = dt.Year.ToString & sM & sD

        Dim sHr As String = IIf(dt.Hour.ToString.Length = 1, "0" & dt.Hour, dt.Hour)
        Dim sMin As String = IIf(dt.Minute.ToString.Length = 1, "0" & dt.Minute, dt.Minute)
        sTime = sHr & ":" & sMin
        If bIncludeSeconds Then
            Dim sSec As String = IIf(dt.Second.ToString.Length = 1, "0" & dt.Second, dt.Second)
            sTime &= ":" & sSec
        End If
    End Sub

#End Region

End Class
