' Implements the base data manager's entry points against a Net2 server. Each sync entry point
' creates its own OemClient, logs in through AuthenticateUser, runs its steps and disposes the
' client. UpdateTables and UpdatePartialTables chain table syncs that stop at the first failing
' step. UpdateOccupancy and UpdateActivities pull access events past the shared last_activity
' cursor and move it forward. StartWatchingTables and StopWatchingTables run a background thread
' that keeps a monitoring client connected; its live events return through ProcessSoftwareEvent or
' ProcessMessageQueueSoftwareEvent.
Imports System.Windows.Forms
Imports System.Data
Imports System.Data.Common
Imports Paxton.Net2.OemClientLibrary
Imports Paxton.Net2.OemClientLibrary.EventViewEnums
Imports System.Xml.Serialization
Imports System.Linq

Imports Ralvaria.Forms
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Models
Imports DataManagerBase.modDataManagerEnums

Partial Public Class PaxtonDataManager
    Inherits DataManagerBase.cBaseDataManager
    Public Overrides Function GetDataManagerType() As DATAMANAGER_TYPE
        Return DATAMANAGER_TYPE.PAXTON
    End Function
    ''' <summary>
    ''' Returns whether the operator login succeeds. The login error is appended after a line break
    ''' to whatever sErr already held, so earlier text is kept.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Dim sErr1 = ""
        Dim bResult = TestConnect(sErr1)
        sErr = sErr & vbCrLf & sErr1
        Return bResult
    End Function
    ''' <summary>
    ''' Each setting overrides its field only when its key is present, so absent keys keep the
    ''' current or default value. CInt, CBool and CDate throw on text they cannot convert.
    ''' </summary>
    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As cDb)
        MyBase.SetSettings(ht, dbConn)
        If m_htSettings.ContainsKey("address") Then m_Address = m_htSettings("address")
        If m_htSettings.ContainsKey("port") Then m_iPort = CInt(m_htSettings("port"))
        If m_htSettings.ContainsKey("username") Then m_UserName = m_htSettings("username")
        If m_htSettings.ContainsKey("password") Then m_Password = m_htSettings("password")
        If m_htSettings.ContainsKey("muster_only") Then m_bMusterOnly = CBool(m_htSettings("muster_only"))
        If m_htSettings.ContainsKey("map_zones_to_door") Then m_bMapZonesToDoor = CBool(m_htSettings("map_zones_to_door"))
        If m_htSettings.ContainsKey("lookup_activities_as_query") Then m_bLookupActivitiesAsQuery = CBool(m_htSettings("lookup_activities_as_query"))

        ' A non-empty value is split on commas into a new list. An empty value clears the list,
        ' which makes ReconnectWatchingServer skip login and door monitoring.
        If m_htSettings.ContainsKey("doors_to_monitor") Then
            Dim sDoors As String = m_htSettings("doors_to_monitor")
            If Not String.IsNullOrEmpty(sDoors) Then
                m_lsDoorsToMonitor = sDoors.Split(",").ToList
            Else
                m_lsDoorsToMonitor.Clear()
            End If
        End If
        ' The sync methods write both cursors back into m_htSettings, so reloading settings
        ' resumes from the stored event ID and user update time.
        If m_htSettings.ContainsKey("last_activity") Then m_iLastActivityID = CInt(m_htSettings("last_activity"))
        If m_htSettings.ContainsKey("last_user_updated") Then m_dtLastUserUpdatedTime = CDate(m_htSettings("last_user_updated"))

    End Sub
    ''' <summary>
    ''' Passes the settings table and the global DB connection to the setup form and returns the
    ''' form's dialog result.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As DialogResult
        Dim f As New frmPaxtonSetup()
        Return f.ShowFrm(m_htSettings, g_dbConn)
    End Function

    ''' <summary>
    ''' Runs only while occupancy pulling is on. A DB connection is opened for the door lookups in
    ''' MapUserLastZone. iLastEvent tracks the highest event ID seen, including events that fail to
    ''' map. For example, events 101, 104 and 107 with only 104 mapped move a stored cursor of 100
    ''' to 107.
    ''' </summary>
    Public Overrides Function UpdateOccupancy(sender As Object) As Boolean
        Dim conn As DbConnection = Nothing
        Dim sErr = ""
        Dim lUsersLastZone As New List(Of Ralvaria.Models.BaseData)
        Dim bSuccess = True

        If m_bPullOccupancy Then
            Dim c = CreateClient()
            Try
                conn = g_dbConn.CreateDbConnection("")
                conn.Open()
                If AuthenticateUser(c, sErr) Then
                    Dim iLastEvent As Integer = -1
                    Dim lAccessEvents As List(Of cPaxtonSerializableActivity) = Nothing
                    ' Both sources return only events after m_iLastActivityID from the past day.
                    ' When they return Nothing, the fetch failed and nothing is processed.
                    If m_bLookupActivitiesAsQuery Then
                        lAccessEvents = GetAccessEventsFromQuery(c)
                    Else
                        lAccessEvents = GetAccessEvents(c)
                    End If
                    If lAccessEvents IsNot Nothing AndAlso lAccessEvents.Count > 0 Then
                        Dim model As BaseData = Nothing
                        For Each ev In lAccessEvents
                            model = MapUserLastZone(ev, conn, Nothing, sErr)
                            If iLastEvent < ev.iEventID Then iLastEvent = ev.iEventID
                            If model IsNot Nothing Then lUsersLastZone.Add(model)
                        Next
                        ' The cursor moves only when at least one event mapped. If none map, the
                        ' same events are fetched again on the next run.
                        If lUsersLastZone.Count > 0 Then
                            If m_bPullOccupancy Then RaiseUsersLastZoneUpdated(lUsersLastZone, False)
                            If iLastEvent > m_iLastActivityID Then
                                m_iLastActivityID = iLastEvent
                                ' The cursor is stored in m_htSettings under the key that
                                ' SetSettings reads back, and it is also reported to the base
                                ' class.
                                m_htSettings("last_activity") = m_iLastActivityID
                                RaiseTableStateChangedFromDataManager("last_activity", m_iLastActivityID)
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                RaiseLoggedEvent("Error in Activity Sync: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
            Finally
                If conn IsNot Nothing Then conn.Dispose()
            End Try
            ' The client is disposed after the Try block, so it is released after an exception
            ' too. Exceptions are only logged, and this method always returns True.
            CloseAndDisposeClient(c)
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Follows the same flow as UpdateOccupancy but maps events to badge activities with
    ''' MapActivity. Both methods read and move the one m_iLastActivityID. When both modes run,
    ''' events already passed by one are behind the cursor for the other.
    ''' </summary>
    Public Overrides Function UpdateActivities(sender As Object) As Boolean
        Dim conn As DbConnection = Nothing
        Dim sErr = ""
        Dim bSuccess = True
        Dim lActivities As List(Of BaseData) = Nothing

        If m_bActivitiesFromDM Then
            Dim c = CreateClient()
            Try
                conn = g_dbConn.CreateDbConnection("")
                conn.Open()
                If AuthenticateUser(c, sErr) Then
                    Dim iLastEvent As Integer = -1
                    Dim lAccessEvents As List(Of cPaxtonSerializableActivity) = Nothing
                    If m_bLookupActivitiesAsQuery Then
                        lAccessEvents = GetAccessEventsFromQuery(c)
                    Else
                        lAccessEvents = GetAccessEvents(c)
                    End If
                    If lAccessEvents IsNot Nothing AndAlso lAccessEvents.Count > 0 Then
                        lActivities = New List(Of BaseData)
                        Dim model As BaseData = Nothing
                        For Each ev In lAccessEvents
                            model = MapActivity(ev, conn, Nothing, sErr)
                            If iLastEvent < ev.iEventID Then iLastEvent = ev.iEventID
                            If model IsNot Nothing Then lActivities.Add(model)
                        Next

                        If lActivities.Count > 0 Then
                            If m_bActivitiesFromDM Then
                                RaiseActivitiesAdded(lActivities)
                            End If
                            If iLastEvent > m_iLastActivityID Then
                                m_iLastActivityID = iLastEvent
                                m_htSettings("last_activity") = m_iLastActivityID
                                RaiseTableStateChangedFromDataManager("last_activity", m_iLastActivityID)
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                RaiseLoggedEvent("Error in Activity Sync: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
            Finally
                If conn IsNot Nothing Then conn.Dispose()
            End Try
            CloseAndDisposeClient(c)
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Incremental version of UpdateTables. UpdateUsers fetches only users changed after
    ''' last_user_updated and fills lUpdatedUsers through its ByRef parameter. That list then limits
    ''' the badge and group membership steps to those users. Zones, readers, doors, timezones,
    ''' groups and group readers are still fetched in full, and each step runs only while every
    ''' earlier one succeeded.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
        Dim bSuccess = True
        Dim c = CreateClient()
        Try
            Dim sErr = ""
            If AuthenticateUser(c, sErr) Then
                Dim lUpdatedUsers As New List(Of BaseData)

                If bSuccess Then
                    bSuccess = UpdateUsers(c, True, lUpdatedUsers)
                End If

                If bSuccess Then bSuccess = UpdateBadges(c, True, lUpdatedUsers)

                If bSuccess Then
                    bSuccess = UpdateGenericTable(c, "zones", AddressOf GetZones, AddressOf MapZone, AddressOf RaiseZonesUpdated, AddressOf RaiseZonesRemoved)
                End If

                If bSuccess Then
                    bSuccess = UpdateGenericTable(c, "readers", AddressOf GetReaders, AddressOf MapReader, AddressOf RaiseReadersUpdated, AddressOf RaiseReadersRemoved)
                End If

                If bSuccess Then
                    bSuccess = UpdateDoors(c)
                End If

                ' Muster-only setups stop after doors, which skips timezones, groups and both
                ' group link tables.
                If Not m_bMusterOnly Then
                    If bSuccess Then
                        bSuccess = UpdateTimeZones(c)
                    End If

                    If bSuccess Then
                        bSuccess = UpdateGenericTable(c, "groups", AddressOf GetGroups, AddressOf MapGroup, AddressOf RaiseGroupsUpdated, AddressOf RaiseGroupsRemoved)
                    End If

                    If bSuccess Then
                        bSuccess = UpdateGroupsUsers(c, True, lUpdatedUsers)
                    End If

                    If bSuccess Then
                        bSuccess = UpdateGroupsReaders(c)
                    End If

                End If
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Error in Partial Sync: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        End Try
        CloseAndDisposeClient(c)
        Return bSuccess
    End Function

    ''' <summary>
    ''' Full sync in dependency order. Later steps look up local ids of rows synced by earlier ones:
    ''' badges need users, doors need readers and zones, and group links need groups, users, readers
    ''' and timezones. Passing Nothing as the user list makes the badge and group-user steps cover
    ''' every user and check deletions across the whole table.
    ''' </summary>
    Public Overrides Function UpdateTables(sender As Object) As Boolean
        Dim bSuccess = True
        Dim c = CreateClient()
        Try
            Dim sErr = ""
            If AuthenticateUser(c, sErr) Then

                If bSuccess Then
                    bSuccess = UpdateUsers(c, False, Nothing)
                End If

                If bSuccess Then
                    bSuccess = UpdateBadges(c, False, Nothing)
                End If

                If bSuccess Then
                    bSuccess = UpdateGenericTable(c, "zones", AddressOf GetZones, AddressOf MapZone, AddressOf RaiseZonesUpdated, AddressOf RaiseZonesRemoved)
                End If

                If bSuccess Then
                    bSuccess = UpdateGenericTable(c, "readers", AddressOf GetReaders, AddressOf MapReader, AddressOf RaiseReadersUpdated, AddressOf RaiseReadersRemoved)
                End If

                If bSuccess Then
                    bSuccess = UpdateDoors(c)
                End If

                If Not m_bMusterOnly Then
                    If bSuccess Then
                        bSuccess = UpdateTimeZones(c)
                    End If

                    If bSuccess Then
                        bSuccess = UpdateGenericTable(c, "groups", AddressOf GetGroups, AddressOf MapGroup, AddressOf RaiseGroupsUpdated, AddressOf RaiseGroupsRemoved)
                    End If

                    If bSuccess Then
                        bSuccess = UpdateGroupsUsers(c, False, Nothing)
                    End If

                    If bSuccess Then
                        bSuccess = UpdateGroupsReaders(c)
                    End If
                End If
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Error in Full Sync: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        End Try
        CloseAndDisposeClient(c)
        Return bSuccess
    End Function


    ''' <summary>
    ''' Any earlier watcher thread is aborted before m_bExit is cleared, so only one loop works on
    ''' the shared watcher client. The thread is a background thread, so it does not keep the
    ''' process alive.
    ''' </summary>
    Public Overrides Sub StartWatchingTables()
        MyBase.StartWatchingTables()
        If m_th IsNot Nothing Then
            If m_th.IsAlive Then m_th.Abort()
            m_th = Nothing
        End If
        m_bExit = False
        m_th = New Threading.Thread(AddressOf WatcherThread)
        m_th.IsBackground = True
        m_th.Name = "PaxtonWatcherThread"
        m_th.Start()
    End Sub
    ''' <summary>
    ''' m_bReconnectServer starts as True, so the first pass connects. ReconnectWatchingServer is
    ''' retried each second until it returns True, and ServerReconnect sets the flag again to force
    ''' a new client. On exit the handlers are detached before disposal, so the old client no longer
    ''' calls into this instance.
    ''' </summary>
    Private Sub WatcherThread()
        m_bWatcherThreadRunning = True
        m_bReconnectServer = True

        Do
            If m_bReconnectServer Then
                'Im just going to do this whether it fails or not
                If ReconnectWatchingServer() Then m_bReconnectServer = False
            End If
            If m_bExit Then Exit Do

            Threading.Thread.Sleep(1000)

        Loop

        If m_WatcherClient IsNot Nothing Then
            RemoveHandler m_WatcherClient.Net2AccessEvent, AddressOf AccessEvent
            RemoveHandler m_WatcherClient.Net2ServerDisconnected, AddressOf ServerDisconnect
            RemoveHandler m_WatcherClient.Net2ServerReconnected, AddressOf ServerReconnect
            CloseAndDisposeClient(m_WatcherClient)
        End If

        m_bWatcherThreadRunning = False
    End Sub
    ''' <summary>
    ''' Asks the loop to exit, then waits through at most 31 sleeps of 100 ms (about 3.1 s) for it
    ''' to clean up. The loop can be asleep for a second or busy reconnecting, so it may outlast the
    ''' wait; the thread is aborted either way.
    ''' </summary>
    Public Overrides Sub StopWatchingTables()


        If m_bWatcherThreadRunning Then
            m_bExit = True
            Dim iWaitLoops As Integer = 0
            Do While m_bWatcherThreadRunning

                Threading.Thread.Sleep(100)
                iWaitLoops += 1
                If iWaitLoops > 30 Then Exit Do
            Loop
        End If
        If m_th IsNot Nothing Then
            m_th.Abort()
            m_th = Nothing
        End If


        MyBase.StopWatchingTables()
    End Sub

    Public Overrides Sub ProcessSoftwareEvents()
        MyBase.ProcessSoftwareEvents()
    End Sub
    ''' <summary>
    ''' Maps one stored event object for the given list. The model is appended to the caller's
    ''' lBaseData, and that whole list is raised. Lookups run without a connection or transaction.
    ''' The method returns True even when the event maps to Nothing. It returns False only on an
    ''' exception, including an obj that is not a cPaxtonSerializableActivity.
    ''' </summary>
    Public Overrides Function ProcessSoftwareEvent(obj As Object, lType As LISTS, ByRef lBaseData As Global.System.Collections.Generic.List(Of Ralvaria.Models.BaseData), bRemoveEvent As Boolean, ByRef sErr As String) As Boolean
        Dim bResult As Boolean = False
        Dim model As Ralvaria.Models.BaseData = Nothing
        Dim conn As DbConnection = Nothing
        Try
            Dim ev As cPaxtonSerializableActivity = obj

            Select Case lType
                Case LISTS.ACTIVITIES
                    model = MapActivity(ev, conn, Nothing, sErr)
                    If model IsNot Nothing Then
                        lBaseData.Add(model)
                        RaiseActivitiesAdded(lBaseData)
                    End If
                Case LISTS.USERS_LAST_ZONE
                    model = MapUserLastZone(ev, conn, Nothing, sErr)
                    If model IsNot Nothing Then
                        lBaseData.Add(model)
                        RaiseUsersLastZoneUpdated(lBaseData, False)
                    End If
            End Select
            bResult = True
        Catch ex As Exception
            sErr = GetExceptionText(ex, 25)
            bResult = False
        End Try
        Return bResult
    End Function
    ''' <summary>
    ''' Queue messages carry the event as Base64 text. It is decoded and then mapped inside the
    ''' caller's connection and transaction. Activities take priority when both modes are on. bd is
    ''' left unchanged when neither mode is on, and it becomes Nothing when the mapper filters the
    ''' event out.
    ''' </summary>
    Public Overrides Function ProcessMessageQueueSoftwareEvent(obj As Object, ByRef bd As BaseData, conn As Global.System.Data.Common.DbConnection, trans As Global.System.Data.Common.DbTransaction, ByRef sErr As String) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim ev As cPaxtonSerializableActivity = modGeneral.DeSerializeDataFromB64(CStr(obj))

            If m_bActivitiesFromDM Then
                bd = MapActivity(ev, conn, trans, sErr)
            ElseIf m_bPullOccupancy Then
                bd = MapUserLastZone(ev, conn, trans, sErr)
            End If

            bResult = True
        Catch ex As Exception
            sErr = GetExceptionText(ex, 25)
        End Try
        Return bResult
    End Function
    ''' <summary>
    ''' Pushes local activities to Net2 only when that direction is enabled. A new client is logged
    ''' in and handed to the base implementation as its sender, then disposed. A failed login
    ''' returns False without calling the base.
    ''' </summary>
    Public Overrides Function SendXPressEntryActivitiesToDM(sender As Object) As Boolean
        If Not m_bActivitiesToDM Then Return False

        Dim bResult As Boolean = False
        Dim c As OemClient = Nothing
        Dim bLogin As Boolean = False
        Dim sErr As String = ""

        If c Is Nothing Then
            c = CreateClient()
            bLogin = AuthenticateUser(c, sErr)
        End If
        If bLogin Then
            bResult = MyBase.SendXPressEntryActivitiesToDM(c)
        End If
        If c IsNot Nothing Then CloseAndDisposeClient(c)

        Return bResult
    End Function

    ''' <summary>
    ''' Lists devices for the settings form. The device query yields one row per peripheral, so
    ''' entries are deduplicated on Address. Each entry is labelled with the first PeripheralName
    ''' seen and carries the address text as its value. A failed login prefixes sErr and returns an
    ''' empty list.
    ''' </summary>
    Public Function GetDoors(ByRef sErr As String) As List(Of Ralvaria.Forms.ItemWithID)
        Dim lDoors As New List(Of Ralvaria.Forms.ItemWithID)
        Dim lDoorNames As New List(Of String)
        Dim client = CreateClient()
        If AuthenticateUser(client, sErr) Then

            Dim ds = GetDoors(client)
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                Dim ht As New Hashtable
                For Each dr As DataRow In ds.Tables(0).Rows
                    Dim sDoorName As String = NullToString(dr("Address"), "")
                    If Not lDoorNames.Contains(sDoorName) Then
                        lDoorNames.Add(sDoorName)
                        lDoors.Add(New Ralvaria.Forms.ItemWithID(NullToString(dr("PeripheralName"), ""), sDoorName))
                    End If
                Next
            End If
        Else
            sErr = "Failed to Log in: " & sErr
        End If

        CloseAndDisposeClient(client)
        Return lDoors

    End Function

    ''' <summary>
    ''' Creates 1000 Net2 users through the import batch API. Each user gets one token whose card
    ''' number equals its loop index and one access level row with ID 1. The calls must run in
    ''' order: start batch, add users, validate, add valid users, end batch. If adding to the batch
    ''' fails, the batch is not ended and False is returned.
    ''' </summary>
    Public Function AddUsers(ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = False
        Dim c As OemClient = Nothing

        Try
            c = CreateClient()
            If AuthenticateUser(c, sErr) Then

                Dim ds As New ImportUserSet()

                c.ImportStartBatch()

                For iLoop = 1 To 1000

                    ' add some users

                    Dim newuserrow As ImportUserSet.UserRow
                    newuserrow = ds.User.NewUserRow()
                    newuserrow.rw_id = iLoop
                    newuserrow.s_nm = iLoop.ToString()
                    newuserrow.f_nm = "User"
                    newuserrow.m_nm = ""
                    newuserrow.dpt_id = 0
                    newuserrow.dpt_nm = "(none)"
                    newuserrow.pin = "9865"
                    newuserrow.act_dt = ""
                    newuserrow.exp_dt = ""
                    newuserrow.ext = "555"
                    newuserrow.phn = "555 555 5555"
                    newuserrow.fax = "555 555 5555"
                    newuserrow.alm_usr = True
                    newuserrow.ld_exmpt = False
                    newuserrow.apb_usr = True
                    newuserrow.img_nm = ""
                    newuserrow.fld_1 = "fld1"
                    newuserrow.fld_2 = "fld2"
                    newuserrow.fld_3 = "fld3"
                    newuserrow.fld_4 = "fld4"
                    newuserrow.fld_5 = "fld5"
                    newuserrow.fld_6 = "fld6"
                    newuserrow.fld_7 = "fld7"
                    newuserrow.fld_8 = "fld8"
                    newuserrow.fld_9 = "fld9"
                    newuserrow.fld_10 = "fld10"
                    newuserrow.fld_11 = "fld11"
                    newuserrow.fld_12 = "fld12"
                    newuserrow.fld_13 = "fld13"
                    newuserrow.fld_14 = "fld14"
                    ds.User.AddUserRow(newuserrow)

                    Dim newrow As ImportUserSet.TokenRow
                    newrow = ds.Token.NewTokenRow
                    ' Setting UserRow links the token to its user inside the typed data set, which
                    ' is how the import pairs them.
                    newrow.UserRow = newuserrow
                    newrow.cd_no = iLoop
                    newrow.cd_typ = 0
                    newrow.cd_lst = False
                    ds.Token.AddTokenRow(newrow)

                    Dim newAccessLevelrow As ImportUserSet.AccessLevelRow
                    newAccessLevelrow = ds.AccessLevel.NewAccessLevelRow()
                    newAccessLevelrow.UserRow = newuserrow
                    newAccessLevelrow.acc_lvl_id = 1
                    newAccessLevelrow.acc_lvl_nm = "All hours, all doors"
                    newAccessLevelrow.ordinal = 1
                    ds.AccessLevel.AddAccessLevelRow(newAccessLevelrow)

                Next
                If (c.ImportAddUsersToBatch(ds)) Then
                    If c.ImportValidateUserData() Then c.ImportAddValidUsersToDatabase()
                    c.ImportEndBatch()
                    bSuccess = True
                End If
            End If
        Catch ex As Exception
            bSuccess = False
            sErr = GetExceptionText(ex, 25)
        End Try
        CloseAndDisposeClient(c)

        Return bSuccess
    End Function

    ''' <summary>
    ''' Rewrites every user with an ID above 0, passing back its current fields and advanced access
    ''' permissions. Only the image path changes, and it is built from the user ID plus ".jpg".
    ''' </summary>
    Public Function UpdatePictures(ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean
        Dim c As OemClient = Nothing
        Dim sCustomFields() As String

        Try
            c = CreateClient()
            If AuthenticateUser(c, sErr) Then
                Dim userview As IUsers = c.ViewUserRecords(" UserID > 0 ", True)

                For Each kvp As KeyValuePair(Of Integer, IUserView) In userview.UsersList()
                    Dim uv = kvp.Value
                    Dim iai As IIndividualReaderAreas = c.ViewUserIndividualAccessAdvancedPermissions(uv.UserId)
                    Dim bSuccessWrite As Boolean = c.UpdateUserRecord(uv.UserId, _
                       iai, _
                       uv.DepartmentId, _
                       uv.AntiPassbackUser, _
                       uv.AlarmUser, _
                       uv.FirstName, _
                       uv.MiddleName, _
                       uv.Surname, _
                       uv.Telephone, _
                       uv.Extension, _
                       uv.PIN, _
                       "C:\RalvariaSamplePictures\" & uv.UserId & ".jpg", _
                       uv.ActivationDate, _
                       uv.Active, _
                       uv.Fax, _
                       uv.ExpiryDate, _
                       sCustomFields)
                Next

            End If
        Catch ex As Exception
            sErr = GetExceptionText(ex, 25)
        End Try

        Return bSuccess
    End Function

End Class
