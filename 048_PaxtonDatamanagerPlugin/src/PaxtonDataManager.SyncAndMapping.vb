' Copies Net2 users, badges, zones, readers, doors, timezones, groups and their links into local
' tables, and maps Net2 events into activity and occupancy models. Each Update step fetches from
' the OemClient and maps rows using hashtables of local id keyed by external_id, read from the
' database. It then raises the batch as updated and raises local records missing from it as
' removed. Event mapping finds a door by its Net2 address and a user and badge by prefixed
' external ID. The watcher connection, event handlers, write-back of activities, client creation,
' login and disposal helpers used by every entry point are also here.
Imports System.Data.Common
Imports System.Drawing
Imports Paxton.Net2.OemClientLibrary
Imports Paxton.Net2.OemClientLibrary.EventViewEnums
Imports Ralvaria.Forms
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Models
Imports DataManagerBase


Partial Public Class PaxtonDataManager
    Inherits DataManagerBase.cBaseDataManager
    ''' <summary>
    ''' Syncs a table whose Net2 rows map one-to-one to models. Each row of the first result table
    ''' goes through mapFunct, and the list is raised through updateFunct. GetDeletedRecords
    ''' compares the list with sTable, and local rows no longer in Net2 go to removeFunct. A missing
    ''' data set or table counts as failure: the client's last error is logged and no removal is
    ''' attempted.
    ''' </summary>
    Private Function UpdateGenericTable(c As OemClient, sTable As String, getFunct As getFunctDelegate, mapFunct As mapFunctDelegate, updateFunct As updateFunctDelegate, removeFunct As removeFunctDelegate) As Boolean
        RaiseLoggedEvent("Updating " & sTable, LOG_TYPE.DEBUG)
        Dim bSuccess = True
        Dim sErr = ""
        Dim lBaseData As New List(Of BaseData)

        Try
            Dim ds As DataSet = getFunct(c)
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0) IsNot Nothing Then
                Dim dt As DataTable = ds.Tables(0)
                For Each dr As DataRow In dt.Rows
                    Dim model = mapFunct(dr)
                    lBaseData.Add(model)
                Next
                If lBaseData.Count > 0 Then
                    updateFunct(lBaseData)
                End If
                Dim deleted = GetDeletedRecords(sTable, lBaseData, True, Nothing)
                If deleted IsNot Nothing AndAlso deleted.Count > 0 Then
                    removeFunct(deleted)
                End If
            Else
                sErr = c.LastErrorMessage
                bSuccess = False
            End If
        Catch ex As Exception
            sErr = GetExceptionText(ex, 25)
            bSuccess = False
        End Try
        If Not bSuccess Then RaiseLoggedEvent("Failed to update " & sTable & ": " & sErr, LOG_TYPE.ERROR)
        Return bSuccess
    End Function

    ''' <summary>
    ''' Maps each Net2 user and picture and raises them in batches of 500, clearing the batch lists
    ''' each time. Deletion checks use lBaseDataExists, which keeps only the external ID of every
    ''' mapped user, because lUsers loses earlier batches. Deletions are checked only on full runs,
    ''' since a partial run sees only changed users. The highest LastUpdated seen becomes the next
    ''' partial run's cutoff.
    ''' </summary>
    Private Function UpdateUsers(c As OemClient, bPartial As Boolean, ByRef lUsers As List(Of BaseData)) As Boolean
        RaiseLoggedEvent("Updating Users", LOG_TYPE.DEBUG)

        Dim bSuccess = True
        Dim lBaseDataExists As New List(Of BaseData)

        Dim lBaseData As New List(Of BaseData)
        Dim lBaseDataDeleted As List(Of BaseData) = Nothing
        Dim lPictures As List(Of BaseData) = New List(Of BaseData)
        Dim iCount As Integer = 0

        ' The full sync passes Nothing. The partial caller receives the mapped models back through
        ' this ByRef list.
        If lUsers Is Nothing Then lUsers = New List(Of BaseData)


        Try
            Dim users As IUsers = GetUsers(c, bPartial)
            Dim dtLast As DateTime = DateTime.MinValue


            If users IsNot Nothing Then
                For Each kvp As KeyValuePair(Of Integer, IUserView) In users.UsersList()
                    iCount += 1
                    Dim model = MapUser(kvp.Key, kvp.Value)

                    If model IsNot Nothing Then
                        lUsers.Add(model)
                        If dtLast < kvp.Value.LastUpdated Then dtLast = kvp.Value.LastUpdated
                        Dim modelExists = New BaseData()
                        modelExists.external_id = model.external_id
                        lBaseDataExists.Add(modelExists)
                    End If

                    Dim pic = MapPicture(kvp.Key, kvp.Value)
                    If pic IsNot Nothing Then
                        lPictures.Add(pic)
                    End If

                    ' For example, 1,200 users are raised as batches at user 500 and user 1,000,
                    ' and the remaining 200 after the loop.
                    If iCount Mod 500 = 0 Then
                        RaiseLoggedEvent("Downloaded " & iCount & " users", LOG_TYPE.DEBUG)
                        If lUsers.Count > 0 Then
                            RaiseUsersUpdated(lUsers, Nothing)
                            lUsers.Clear()
                        End If
                        If lPictures.Count > 0 Then
                            RaisePicturesUpdated(lPictures)
                            lPictures.Clear()
                        End If
                    End If
                Next
                If lUsers.Count > 0 Then RaiseUsersUpdated(lUsers, Nothing)
                If Not bPartial Then
                    lBaseDataDeleted = GetDeletedRecords("users", lBaseDataExists, True, Nothing)
                    If lBaseDataDeleted IsNot Nothing AndAlso lBaseDataDeleted.Count > 0 Then
                        RaiseUsersRemoved(lBaseDataDeleted)
                    End If
                End If
                If lPictures.Count > 0 Then
                    RaisePicturesUpdated(lPictures)
                End If
            End If

            ' The cutoff is stored and reported only when it moves forward, so a partial run that
            ' finds no users keeps the old cutoff.
            If m_dtLastUserUpdatedTime < dtLast Then
                m_dtLastUserUpdatedTime = dtLast
                m_htSettings("last_user_updated") = m_dtLastUserUpdatedTime
                RaiseTableStateChangedFromDataManager("last_user_updated", m_dtLastUserUpdatedTime)
            End If
        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent("Error Updating users: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        End Try

        Return bSuccess
    End Function
    ''' <summary>
    ''' Maps Net2 card rows to badges owned by local users. A partial run with no changed users
    ''' returns True at once, because GetBadges would return Nothing for an empty list.
    ''' htExternalExpire maps the Net2 user ID to the local user id and end date. The Net2 ID is
    ''' external_id without its prefix, or -1 if that is not a number. MapBadges uses it for the
    ''' owner and the expiry flag.
    ''' </summary>
    Private Function UpdateBadges(c As OemClient, bPartial As Boolean, lUsers As List(Of BaseData)) As Boolean
        RaiseLoggedEvent("Updating Badges", LOG_TYPE.DEBUG)
        Dim bSuccess = True
        Dim lBadges As New List(Of BaseData)
        Dim lBadgeDeleted As List(Of BaseData) = Nothing

        If bPartial And (lUsers IsNot Nothing AndAlso lUsers.Count = 0) Then Return True   'pretend success.

        Try
            Dim htExternalExpire As New Hashtable
            'Make sure to not Select the PINS from the database as these are to remain on the trusted system.
            'This will prevent access control passwords from being compromised if the CMS is popped as the badges table is not hashed
            Dim dtBadge = g_dbConn.GetDataTableBySQL("SELECT id, external_id, end_date FROM users WHERE deleted_at IS NULL AND external_id IS NOT NULL", Nothing, Nothing, "")
            If dtBadge IsNot Nothing Then
                For Each dr As DataRow In dtBadge.Rows
                    htExternalExpire(NullToInteger(RemoveDMPrefix(dr("external_id")), -1)) = New KeyValuePair(Of Integer, DateTime)(NullToInteger(dr("id"), -1), NullToDate(dr("end_date")))
                Next
            End If

            Dim cards As DataSet = GetBadges(c, lUsers)
            If cards IsNot Nothing Then
                If cards.Tables.Count > 0 AndAlso cards.Tables(0) IsNot Nothing Then
                    Dim dt = cards.Tables(0)
                    If dt.Rows.Count > 0 Then
                        For Each dr As DataRow In dt.Rows
                            Dim model = MapBadges(dr, htExternalExpire)
                            If model IsNot Nothing Then
                                lBadges.Add(model)
                            End If
                        Next
                        If lBadges.Count > 0 Then
                            RaiseBadgesUpdated(lBadges)
                        End If
                    End If
                    ' With a user list, only badges belonging to those users are checked for
                    ' removal. Without one, any local badge missing from the fetched cards is
                    ' removed.
                    If lUsers IsNot Nothing Then
                        lBadgeDeleted = GetChildDeletedRecordsCorrect("users", "badges", lUsers, lBadges, "user_id", True, True, Nothing)
                    Else
                        lBadgeDeleted = GetDeletedRecords("badges", lBadges, True, Nothing)
                    End If
                    If lBadgeDeleted IsNot Nothing AndAlso lBadgeDeleted.Count > 0 Then
                        RaiseBadgesRemoved(lBadgeDeleted)
                    End If
                Else
                    'Consider it an error if zero tables are returned.
                    bSuccess = False
                    RaiseLoggedEvent("Error Querying Cards. 0 Tables Returned: " & c.LastErrorMessage, LOG_TYPE.ERROR)
                End If
            Else
                bSuccess = False
                RaiseLoggedEvent("Error Querying Cards: " & c.LastErrorMessage, LOG_TYPE.ERROR)
            End If
        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent("Error Updating Badges: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        End Try


        Return bSuccess
    End Function

    ''' <summary>
    ''' Builds one door per Net2 device. Local readers and zones are loaded into lookups keyed by
    ''' external_id. When zones are not mapped from Net2, existing local doors are loaded so
    ''' MapDoors can keep their zones. A failed reader or zone query sets bSuccess to False, but
    ''' doors are still built with whatever loaded, and the failure is logged at the end.
    ''' </summary>
    Private Function UpdateDoors(c As OemClient) As Boolean
        RaiseLoggedEvent("Updating Doors", LOG_TYPE.DEBUG)
        Dim bSuccess = True
        Dim sErr = ""
        Dim lBaseData As New List(Of BaseData)
        Dim lBaseDataDeleted As List(Of BaseData) = Nothing

        Try
            Dim htReaders As New Hashtable
            Dim dtReaders = g_dbConn.GetDataTableBySQL("SELECT id, external_id FROM readers WHERE external_id IS NOT NULL AND deleted_at IS NULL", Nothing, Nothing, sErr)
            If dtReaders IsNot Nothing Then
                For Each dr As DataRow In dtReaders.Rows
                    htReaders.Item(dr("external_id")) = dr("id")
                Next
            Else
                bSuccess = False
                sErr = "Failed to get Readers: " & sErr
            End If

            Dim htZones As New Hashtable
            Dim dtZones = g_dbConn.GetDataTableBySQL("SELECT * FROM zones WHERE deleted_at IS NULL", Nothing, Nothing, sErr)
            If dtZones IsNot Nothing Then
                For Each dr As DataRow In dtZones.Rows
                    htZones.Item(dr("external_id")) = dr("id")
                Next
            Else
                bSuccess = False
                sErr = "Failed to get Zones: " & sErr
            End If

            Dim htDoors As New Hashtable
            If Not m_bMapZonesToDoor Then
                Dim dtDoors = g_dbConn.GetDataTableBySQL("SELECT * FROM doors WHERE deleted_at IS NULL AND external_id IS NOT NULL", Nothing, Nothing, sErr)
                If dtDoors IsNot Nothing Then
                    For Each dr As DataRow In dtDoors.Rows
                        Dim d As New Ralvaria.Models.DoorData(dr)
                        htDoors.Item(d.external_id) = d
                    Next
                End If
            End If

            Dim ds As DataSet = GetDoors(c)
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then

                Dim htReaderBadges As New Hashtable
                ' The device query returns several rows per device, one per peripheral and area
                ' gateway. Rows are therefore grouped by device ID first; for example, a door
                ' peripheral plus entry and exit readers give three rows under one key.
                For Each dr As DataRow In ds.Tables(0).Rows
                    Dim iDoorID = CInt(dr("ID"))
                    If htReaderBadges.ContainsKey(iDoorID) Then
                        Dim lRows = CType(htReaderBadges(iDoorID), List(Of DataRow))
                        lRows.Add(dr)
                        htReaderBadges.Item(iDoorID) = lRows
                    Else
                        Dim l As New List(Of DataRow)
                        l.Add(dr)
                        htReaderBadges.Item(iDoorID) = l
                    End If
                Next
                For Each item As DictionaryEntry In htReaderBadges
                    Dim model As BaseData = MapDoors(item, htDoors, htReaders, htZones)
                    If model IsNot Nothing Then lBaseData.Add(model)
                Next

                If lBaseData.Count > 0 Then
                    RaiseDoorsUpdated(lBaseData)
                End If
                ' Doors are compared by the device-ID external_id set in MapDoors, so devices gone
                ' from Net2 are removed locally.
                lBaseDataDeleted = GetDeletedRecords("doors", lBaseData, True, Nothing)
                If lBaseDataDeleted IsNot Nothing AndAlso lBaseDataDeleted.Count > 0 Then
                    RaiseDoorsRemoved(lBaseDataDeleted)
                End If
            Else
                bSuccess = False
                sErr = "Failed to get doors from Paxton Query: " & c.LastErrorMessage
            End If
        Catch ex As Exception
            bSuccess = False
            sErr = GetExceptionText(ex, 25)
        End Try
        If Not bSuccess Then RaiseLoggedEvent("Error Updating doors: " & sErr, LOG_TYPE.ERROR)


        Return bSuccess
    End Function

    ''' <summary>
    ''' Syncs timezones first, then their timeslots as intervals. Intervals link to the local
    ''' timezone id read back from the timezones table, so the timezone batch is raised before that
    ''' query runs. If the query returns nothing, no intervals are mapped.
    ''' </summary>
    Private Function UpdateTimeZones(c As OemClient) As Boolean
        RaiseLoggedEvent("Updating Timezones", LOG_TYPE.DEBUG)
        Dim bSuccess = True
        Dim lBaseData As New List(Of BaseData)
        Dim lBaseDataDeleted As List(Of BaseData) = Nothing
        Dim lBaseDataInterval As New List(Of BaseData)
        Dim lBaseDataIntervalDeleted As List(Of BaseData) = Nothing

        Try
            Dim timezones As ITimezones = c.ViewTimezones()
            If timezones IsNot Nothing Then
                Dim tz As Dictionary(Of Integer, String) = timezones.TimezonesDictionary()
                Dim slots As Dictionary(Of Integer, ITimeslot) = timezones.TimeslotsDictionary()

                For Each kvp As KeyValuePair(Of Integer, String) In timezones.TimezonesDictionary()
                    Dim model As BaseData = MapTimeZone(kvp.Key, kvp.Value)
                    If model IsNot Nothing Then lBaseData.Add(model)
                Next
                If lBaseData.Count > 0 Then
                    RaiseTimezonesUpdated(lBaseData)
                End If
                lBaseDataDeleted = GetDeletedRecords("timezones", lBaseData, True, Nothing)
                If lBaseDataDeleted IsNot Nothing AndAlso lBaseDataDeleted.Count > 0 Then
                    RaiseTimezonesRemoved(lBaseDataDeleted)
                End If

                'Intervals
                Dim htTimeZones = New Hashtable

                ' Timezone ids are keyed by the prefixed external_id, which MapTimeZoneInterval
                ' builds from the slot's TimezoneId.
                Dim dtTimeZones = g_dbConn.GetDataTableBySQL("SELECT id, external_id FROM timezones WHERE deleted_at IS NULL AND external_id IS NOT NULL", Nothing, Nothing, "")
                If dtTimeZones IsNot Nothing Then
                    For Each dr As DataRow In dtTimeZones.Rows
                        htTimeZones(dr("external_id")) = dr("id")
                    Next

                    For Each kvp In timezones.TimeslotsDictionary()
                        Dim model As BaseData = MapTimeZoneInterval(kvp.Key, kvp.Value, htTimeZones)
                        If model IsNot Nothing Then lBaseDataInterval.Add(model)
                    Next
                End If

                If lBaseDataInterval.Count > 0 Then
                    RaiseTimezoneIntervalsUpdated(lBaseDataInterval)
                End If
                lBaseDataIntervalDeleted = GetDeletedRecords("timezone_intervals", lBaseDataInterval, True, Nothing)
                If lBaseDataIntervalDeleted IsNot Nothing AndAlso lBaseDataIntervalDeleted.Count > 0 Then
                    RaiseTimezoneIntervalsRemoved(lBaseDataIntervalDeleted)
                End If
            End If
        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent("Error Updating timezones: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        End Try

        Return bSuccess
    End Function
    ''' <summary>
    ''' Builds group memberships per local user. The Net2 user ID comes from the user row's
    ''' external_data, and rows without a positive value are skipped. That ID is passed to
    ''' GetGroupsUsers, and each returned access level becomes a GroupUserData through the local
    ''' group lookup. A partial run limits both the user query and the deletion check to the changed
    ''' users, and returns True when there are none.
    ''' </summary>
    Private Function UpdateGroupsUsers(c As OemClient, bPartial As Boolean, lUsers As List(Of BaseData)) As Boolean
        RaiseLoggedEvent("Updating GroupsUsers", LOG_TYPE.DEBUG)
        Dim bSuccess = True
        Dim sErr = ""
        Dim lBaseData As New List(Of BaseData)
        Dim lBaseDataDeleted As List(Of BaseData) = Nothing

        Try
            Dim htGroups = New Hashtable
            Dim dtGroups = g_dbConn.GetDataTableBySQL("SELECT id, external_id FROM groups WHERE deleted_at IS NULL AND external_id IS NOT NULL", Nothing, Nothing, sErr)
            If dtGroups IsNot Nothing Then
                For Each dr As DataRow In dtGroups.Rows
                    htGroups(dr("external_id")) = dr("id")
                Next
            End If

            Dim sWhere = ""
            If bPartial Then
                If lUsers.Count = 0 Then
                    Return True
                Else
                    ' External ids 7 and 9 give " AND external_id IN ('PX_7','PX_9')" with prefix PX. Trim
                    ' drops the trailing comma.
                    sWhere = " AND external_id IN ("
                    For Each bd In lUsers
                        sWhere += "'" & GetExternalIDPrefix() & bd.external_id & "',"
                    Next
                    sWhere = sWhere.Trim(",")
                    sWhere &= ")"
                End If
            End If


            Dim iTotal As Integer = 0

            Dim sSQL = "SELECT id, external_id, external_data FROM users WHERE external_id IS NOT NULL AND deleted_at IS NULL " & sWhere
            Dim dtUsers = g_dbConn.GetDataTableBySQL(sSQL, Nothing, Nothing, "")
            If dtUsers IsNot Nothing Then
                For Each dr As DataRow In dtUsers.Rows
                    iTotal += 1
                    ' Logs progress every 500 users, e.g. "Mapped groups for 500/1200 users".
                    If iTotal Mod 500 = 0 Then RaiseLoggedEvent(String.Format("Mapped groups for {0}/{1} users", iTotal, dtUsers.Rows.Count), LOG_TYPE.DEBUG)

                    Dim iUserExternalID = NullToInteger(dr("external_data"), -1)
                    If iUserExternalID <= 0 Then Continue For
                    Dim iUserID = NullToInteger(dr("id"), -1)
                    Dim iUserNewExternalID = NullToInteger(dr("external_id"), -1)

                    ' Makes one client call per user row, so the step's running time grows with
                    ' the number of synced users.
                    Dim alvs As IAccessLevelDetails = GetGroupsUsers(c, iUserExternalID)

                    For Each alv As IAccessLevelDetailView In alvs.AccessLeveldetailsList()
                        Dim model As GroupUserData = MapGroupUser(alv, iUserID, htGroups)
                        If model IsNot Nothing Then
                            lBaseData.Add(model)
                        Else
                            RaiseLoggedEvent("Failed to map Group for user id:" & iUserID, LOG_TYPE.VERBOSE)
                        End If
                    Next
                Next

                If lBaseData.Count > 0 Then
                    RaiseGroupsUsersUpdated(lBaseData)
                End If
                If bPartial Then
                    lBaseDataDeleted = GetChildDeletedRecordsCorrect("users", "groups_users", lUsers, lBaseData, "user_id", True, True, Nothing)
                Else
                    lBaseDataDeleted = GetDeletedRecords("groups_users", lBaseData, True, Nothing)
                End If
                If lBaseDataDeleted IsNot Nothing AndAlso lBaseDataDeleted.Count > 0 Then
                    RaiseGroupsUsersRemoved(lBaseDataDeleted)
                End If
            End If
        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent("Error Updating groups_users: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        End Try

        Return bSuccess
    End Function
    ''' <summary>
    ''' For each local group, the prefix is stripped from its external_id to get the Net2 access
    ''' level ID, and that level's details are listed. Each detail maps to a group, reader and
    ''' timezone triple. htDoors is filled from the readers table and acts as MapGroupReader's
    ''' reader lookup. Deletions are checked across the whole table on every run.
    ''' </summary>
    Private Function UpdateGroupsReaders(c As OemClient) As Boolean
        RaiseLoggedEvent("Updating GroupsReaders", LOG_TYPE.DEBUG)
        Dim bSuccess = True
        Dim lBaseData As New List(Of BaseData)
        Dim lBaseDataDeleted As List(Of BaseData) = Nothing

        Try
            Dim htGroups = New Hashtable
            Dim dtGroups = g_dbConn.GetDataTableBySQL("SELECT id, external_id FROM groups WHERE deleted_at IS NULL AND external_id IS NOT NULL", Nothing, Nothing, "")
            If dtGroups IsNot Nothing Then
                For Each dr As DataRow In dtGroups.Rows
                    htGroups(dr("external_id")) = dr("id")
                Next
            End If

            Dim htDoors = New Hashtable
            Dim dtDoors = g_dbConn.GetDataTableBySQL("SELECT id, external_id FROM readers WHERE deleted_at IS NULL AND external_id IS NOT NULL", Nothing, Nothing, "")
            If dtDoors IsNot Nothing Then
                For Each dr As DataRow In dtDoors.Rows
                    htDoors(dr("external_id")) = dr("id")
                Next
            End If

            Dim htTimezones = New Hashtable
            Dim dtTimezones = g_dbConn.GetDataTableBySQL("SELECT id, external_id FROM timezones WHERE deleted_at IS NULL AND external_id IS NOT NULL", Nothing, Nothing, "")
            If dtTimezones IsNot Nothing Then
                For Each dr As DataRow In dtTimezones.Rows
                    htTimezones(dr("external_id")) = dr("id")
                Next
            End If

            For Each di As DictionaryEntry In htGroups 'This will cascade the door and timezones.


                Dim alvs As IAccessLevelDetails = Nothing
                alvs = GetGroupsReadersFromReader(c, RemoveDMPrefix(di.Key))

                For Each alv As IAccessLevelDetailView In alvs.AccessLeveldetailsList()
                    Dim model As BaseData = MapGroupReader(alv, CType(htGroups, Hashtable), htDoors, htTimezones)
                    If model IsNot Nothing Then lBaseData.Add(model)
                Next
            Next
            If lBaseData.Count > 0 Then
                RaiseGroupsReadersUpdated(lBaseData)
            End If
            lBaseDataDeleted = GetDeletedRecords("groups_readers", lBaseData, True, Nothing)
            If lBaseDataDeleted IsNot Nothing AndAlso lBaseDataDeleted.Count > 0 Then
                RaiseGroupsReadersRemoved(lBaseDataDeleted)
            End If
        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent("Error Updating groups_readers: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        End Try

        Return bSuccess
    End Function


#Region "Export Functions"
    ''' <summary>
    ''' Selects all users with a positive ID. Partial runs add a LastUpdated filter against the
    ''' stored cutoff, formatted down to milliseconds; the FFF specifier drops trailing zero
    ''' fractions.
    ''' </summary>
    Private Function GetUsers(c As OemClient, bPartial As Boolean) As IUsers
        Dim sWhere As String = " UserID > 0 "
        If bPartial Then
            Dim sLast = Format(m_dtLastUserUpdatedTime, "yyyy-MM-dd HH:mm:ss.FFF")
            sWhere &= " AND LastUpdated > '" & sLast & "' "
        End If

        Dim users As IUsers = c.ViewUserRecords(sWhere, True)

        Return users
    End Function
    ''' <summary>
    ''' Nothing selects every card. A list narrows the query to those users' external IDs; for
    ''' example, IDs 7 and 9 give " WHERE UserID IN (7,9)" once Trim removes the last comma. An
    ''' empty list returns Nothing, which UpdateBadges would log as a query error, so that caller
    ''' returns before this when the list is empty.
    ''' </summary>
    Private Function GetBadges(c As OemClient, lUsers As List(Of BaseData)) As DataSet
        Dim sWhere = ""
        If lUsers IsNot Nothing Then
            If lUsers.Count = 0 Then Return Nothing 'Stop processing. There are no users added.
            sWhere = " WHERE UserID IN ("
            For Each bd In lUsers
                sWhere += bd.external_id & ","
            Next
            sWhere = sWhere.Trim(",")
            sWhere &= ")"
        End If
        Return c.QueryDb("SELECT * FROM [Net2].[sdk].[Cards] " & sWhere)
    End Function
    ''' <summary>
    ''' UNION merges both area views and removes duplicate rows, so the two views must return
    ''' matching columns.
    ''' </summary>
    Private Function GetZones(c As OemClient) As DataSet
        Dim s = "SELECT * FROM [Net2].[sdk].[Areas] UNION SELECT * FROM [Net2].[sdk].[AreasEx]"
        RaiseLoggedEvent("Zones Query: " & s, LOG_TYPE.DEBUG)
        Return c.QueryDb(s)
    End Function
    ''' <summary>
    ''' Only peripherals whose type equals READERTYPE are synced as readers.
    ''' </summary>
    Private Function GetReaders(c As OemClient) As DataSet
        Dim s = "SELECT * FROM [Net2].[sdk].[PeripheralNames] WHERE PeripheralType = " & READERTYPE
        RaiseLoggedEvent("Readers Query: " & s, LOG_TYPE.DEBUG)
        Return c.QueryDb(s)
    End Function
    ''' <summary>
    ''' LEFT JOINs keep devices without a matching peripheral or gateway. Peripherals of type 0 and
    ''' 1 are both included, and each gateway adds a row. SubAddress later tells MapDoors which row
    ''' is the door and which are the entry and exit readers.
    ''' </summary>
    Private Function GetDoors(c As OemClient) As DataSet
        Dim s = "SELECT d.ID, p.PeripheralID, d.Address, p.PeripheralName, ag.ToAreaID, p.SubAddress FROM [Net2].[sdk].[Devices] d 
                                             LEFT JOIN [Net2].[sdk].[PeripheralNames] p ON d.address = p.SerialNumber AND (p.PeripheralType = 1 or p.PeripheralType=0)
                                             LEFT JOIN [Net2].[sdk].[AreaGateways] ag ON ag.PeripheralID = p.PeripheralID"
        RaiseLoggedEvent("Doors Query: " & s, LOG_TYPE.DEBUG)
        Return c.QueryDb(s)
    End Function
    Private Function GetTimezones(c As OemClient) As ITimezones
        Return c.ViewTimezones
    End Function
    Private Function GetGroups(c As OemClient) As DataSet
        Dim s = "SELECT * FROM [Net2].[sdk].[AccessLevels] "
        RaiseLoggedEvent("Groups Query: " & s, LOG_TYPE.DEBUG)
        Return c.QueryDb(s)
    End Function
    ''' <summary>
    ''' Both wrappers call ViewAccessLevelDetail. UpdateGroupsUsers passes a Net2 user ID taken from
    ''' external_data, and UpdateGroupsReaders passes an access level ID.
    ''' </summary>
    Private Function GetGroupsUsers(c As OemClient, iAccessExternal As Integer) As IAccessLevelDetails
        Return c.ViewAccessLevelDetail(iAccessExternal)
    End Function
    Private Function GetGroupsReadersFromReader(c As OemClient, iAccessLevelID As Integer) As IAccessLevelDetails
        Return c.ViewAccessLevelDetail(iAccessLevelID)
    End Function

    Private Function GetAccessEventsFromQuery(c As OemClient) As List(Of cPaxtonSerializableActivity)
        Dim lAccess As List(Of cPaxtonSerializableActivity) = Nothing
        ' Only events from the last day with an ID above last_activity. The date is turned into
        ' text in a fixed ISO 8601 format. Returns Nothing, not an empty list, when the
        ' query fails.
        Dim sQuery As String = "SELECT * FROM [Net2].[sdk].[EventsEx] WHERE EventTypeID IN(15,20,22,26,27,30,110) AND EventTime > '" & Date.Now.AddDays(-1).ToString("yyyy-MM-dd'T'HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' AND EventID > " & m_iLastActivityID
        RaiseLoggedEvent("Events Query: " & sQuery, LOG_TYPE.DEBUG)
        Dim ds As DataSet = c.QueryDb(sQuery)
        ' Exactly one result table is required. A table with no rows still returns an empty list
        ' rather than Nothing.
        If ds IsNot Nothing AndAlso ds.Tables.Count = 1 Then
            Dim dt As DataTable = ds.Tables(0)
            lAccess = New List(Of cPaxtonSerializableActivity)
            For Each dr As DataRow In dt.Rows
                lAccess.Add(New cPaxtonSerializableActivity(dr))
            Next
        Else
            RaiseLoggedEvent("Failed to pull activities from Query", LOG_TYPE.ERROR)
        End If
        Return lAccess
    End Function

    ''' <summary>
    ''' Requests up to 1000 events between one day ago and now, across the whole day's time window,
    ''' and passes m_iLastActivityID as the final argument. A failed call logs an error and returns
    ''' Nothing, which the sync callers skip.
    ''' </summary>
    Private Function GetAccessEvents(c As OemClient) As List(Of cPaxtonSerializableActivity)
        Dim lAccess As List(Of cPaxtonSerializableActivity) = Nothing
        Dim events As IEvents = c.ViewEvents(1000, Date.Now.AddDays(-1), Date.Now, "00:00:00", "23:59:59", True, False, False, False, False, "", "", "", "", "", m_iLastActivityID)
        If events IsNot Nothing Then
            lAccess = New List(Of cPaxtonSerializableActivity)
            For Each kvp In events.EventsList()
                lAccess.Add(New cPaxtonSerializableActivity(kvp.Value))
            Next
        Else
            RaiseLoggedEvent("Failed to get activities from Events", LOG_TYPE.ERROR)
        End If
        Return lAccess
    End Function
#End Region

#Region "Data Model Mapping"
    ''' <summary>
    ''' Copies the user's image into a new Bitmap, which the Using block disposes, and turns it into
    ''' bytes with ImageToByteArray. Both external_id and employee_no take the Net2 user ID. A user
    ''' without an image yields Nothing and adds no picture.
    ''' </summary>
    Private Function MapPicture(iUser As Integer, UserView As IUserView) As BaseData
        Dim pic As PictureData = Nothing
        Dim userImage = UserView.UserImage

        If userImage IsNot Nothing Then

            Using pic2 = New Bitmap(userImage)
                pic = New PictureData
                pic.external_id = iUser
                pic.employee_no = iUser
                pic.picture = ImageToByteArray(pic2)
            End Using
            RaiseLoggedEvent("This is the picture: " & userImage.Size.ToString, LOG_TYPE.DEBUG)
        End If

        Return pic
    End Function
    ''' <summary>
    ''' htUsers is keyed by Net2 user ID, so cards whose owner has no local user return Nothing.
    ''' external_id joins user and card number; for example, user 42 with card 1001 gives "42_1001".
    ''' A badge is marked invalid when its owner's end date is already past. End dates no later than
    ''' the early cutoff in the code count as unset.
    ''' </summary>
    Private Function MapBadges(dr As DataRow, htUsers As Hashtable) As BaseData
        Dim badge As BadgeData = Nothing

        badge = New BadgeData()
        If Not htUsers.ContainsKey(dr("UserID")) Then Return Nothing
        Dim kvp As KeyValuePair(Of Integer, DateTime) = htUsers(dr("UserID"))
        badge.user_id = kvp.Key
        badge.external_id = dr("UserID") & "_" & dr("CardNumber")
        badge.badge_no = CStr(dr("CardNumber"))
        If kvp.Value > #1970-1-2# AndAlso kvp.Value < Date.Now Then
            badge.invalid = "User Expired"
        End If

        Return badge
    End Function
    ''' <summary>
    ''' Merges one device's rows into a door keyed by the Net2 device ID. SubAddress 0 supplies the
    ''' name and the address stored in external_data_2, which MapActivity matches against event
    ''' addresses. SubAddress 1 supplies the entry reader and, when zones come from Net2, zone 2
    ''' from ToAreaID. SubAddress 2 supplies the exit reader and zone 1. Entering therefore always
    ''' moves from zone 1 to zone 2.
    ''' </summary>
    Private Function MapDoors(di As DictionaryEntry, htDoors As Hashtable, htReaders As Hashtable, htZones As Hashtable) As BaseData

        Dim d As DoorData = New DoorData()
        d.external_id = CStr(di.Key)
        Dim l As List(Of DataRow) = di.Value
        For Each dr As DataRow In l
            '0 = Door
            '1 = Entry
            '2 = Exit
            Select Case NullToInteger(dr("SubAddress"), -1)
                Case 0
                    d.external_data_2 = CStr(dr("Address"))
                    d.name = CStr(dr("PeripheralName"))
                Case 1
                    d.external_entry_reader_id = htReaders(GetExternalIDPrefix() & dr("PeripheralID").ToString)
                    If m_bMapZonesToDoor Then d.zone_2_id = htZones(GetExternalIDPrefix() & dr("ToAreaID").ToString)
                Case 2
                    d.external_exit_reader_id = htReaders(GetExternalIDPrefix() & dr("PeripheralID").ToString)
                    If m_bMapZonesToDoor Then d.zone_1_id = htZones(GetExternalIDPrefix() & dr("ToAreaID").ToString)
            End Select
        Next
        ' Otherwise both zones are copied from the stored local door, found by the prefixed device
        ' ID. A door not yet stored gets no zones here.
        If Not m_bMapZonesToDoor Then
            'Hash table was built, not from the paxton doors table, but instead from the DM doors table.
            Dim ddDM As DoorData = CType(htDoors(GetExternalIDPrefix() & di.Key.ToString), DoorData)
            If ddDM IsNot Nothing Then
                d.zone_1_id = ddDM.zone_1_id
                d.zone_2_id = ddDM.zone_2_id
            End If
        End If

        Return d
    End Function
    ''' <summary>
    ''' Start and end times are moved onto one fixed day, so only the time of day is kept. A slot
    ''' ending on a later day is cut at 23:59:59; for example, 22:00 to 02:00 the next day becomes
    ''' 22:00 to 23:59:59. external_id is the slot's own ID. The owning timezone is found by its
    ''' prefixed Net2 ID, and GetDayFromPaxtonDay sets the weekday flag.
    ''' </summary>
    Private Function MapTimeZoneInterval(id As Integer, slot As ITimeslot, htTimeZones As Hashtable) As BaseData
        Dim ti As TimezoneIntervalData = New TimezoneIntervalData()
        ti.external_id = slot.SlotId
        ti.start_time = New DateTime(1970, 1, 1, slot.StartTime.Hour(), slot.StartTime.Minute(), slot.StartTime.Second())
        If slot.EndTime.Day() > slot.StartTime.Day() Then
            ti.end_time = New DateTime(1970, 1, 1, 23, 59, 59)
        Else
            ti.end_time = New DateTime(1970, 1, 1, slot.EndTime.Hour(), slot.EndTime.Minute(), slot.EndTime.Second())
        End If
        ti.timezone_id = htTimeZones(GetExternalIDPrefix() & slot.TimezoneId.ToString)
        GetDayFromPaxtonDay(ti, slot)
        Return ti
    End Function

    ''' <summary>
    ''' Returns Nothing when the access level has no local group, and the caller logs that.
    ''' external_id joins the local group and user ids; for example, group 3 and user 17 give
    ''' "3_17", so each pair gets one record.
    ''' </summary>
    Private Function MapGroupUser(groupdetails As IAccessLevelDetailView, iUserID As Integer, htGroupMapping As Hashtable) As BaseData
        Dim gu As GroupUserData = Nothing

        If htGroupMapping.ContainsKey(GetExternalIDPrefix() & groupdetails.AccessLevelId.ToString) Then
            gu = New GroupUserData()
            Dim iGroupID As Integer = CType(htGroupMapping(GetExternalIDPrefix() & groupdetails.AccessLevelId.ToString), Integer)
            gu.group_id = iGroupID
            gu.external_id = iGroupID & "_" & iUserID
            gu.user_id = iUserID
        End If
        Return gu

    End Function

    ''' <summary>
    ''' Requires a local group, a reader looked up by the detail's AreaId, and a timezone. Any
    ''' lookup that misses leaves -1, and the detail is then skipped. external_id is group, reader
    ''' and timezone joined with underscores, e.g. "3_12_2", so each combination gets one record.
    ''' </summary>
    Private Function MapGroupReader(alv As IAccessLevelDetailView, htGroups As Hashtable, htReaders As Hashtable, htTimeZones As Hashtable) As BaseData


        Dim r As GroupReaderData = Nothing

        If alv IsNot Nothing Then
            Dim iGroup As Integer = -1
            Dim iReader As Integer = -1
            Dim iTimeZone As Integer = -1

            If alv.TimezoneId < 1 Then Return Nothing 'This seems to be due to the Permananent timezone not being selected. Or something. Either way, don't map it as it errors in paxton.  It's as if it's soft deleted in their table.  IT's a problem for now
            If htGroups.ContainsKey(GetExternalIDPrefix() & alv.AccessLevelId.ToString) Then iGroup = CType(htGroups(GetExternalIDPrefix() & alv.AccessLevelId.ToString), Integer)
            If htReaders.ContainsKey(GetExternalIDPrefix() & alv.AreaId.ToString) Then iReader = CType(htReaders(GetExternalIDPrefix() & alv.AreaId.ToString), Integer)
            If htTimeZones.ContainsKey(GetExternalIDPrefix() & alv.TimezoneId.ToString) Then iTimeZone = CType(htTimeZones(GetExternalIDPrefix() & alv.TimezoneId.ToString), Integer)

            If iGroup > -1 AndAlso iReader > -1 AndAlso iTimeZone > -1 Then
                r = New GroupReaderData()
                r.external_id = iGroup & "_" & iReader & "_" & iTimeZone
                r.group_id = iGroup
                r.reader_id = iReader
                r.timezone_id = iTimeZone
            End If

        End If

        Return r
    End Function
    ''' <summary>
    ''' Turns one Net2 event into a badge activity, or Nothing. Events with a user ID below 1, or an
    ''' event type in neither list, are dropped; the first list maps to denied and the second to
    ''' granted. The door is then found by its Net2 address, the reader and zones are picked by
    ''' SubAddress, and the badge by prefixed user ID and card number. Any lookup that fails returns
    ''' Nothing with a log entry.
    ''' </summary>
    Private Function MapActivity(ev As cPaxtonSerializableActivity, conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As BaseData
        Dim act As BadgeActivityData
        act = New BadgeActivityData()
        act.external_id = ev.iEventID
        Dim sMSG = "Map Activity- 
                     EventID: " & ev.iEventID & vbCrLf & "EventType: " & ev.iEventTypeEnumerated & vbCrLf & "Timestamp: " & ev.dtEventDateTime & vbCrLf & "User: " & ev.sUserName & vbCrLf & "User ID: " & ev.iUserID & vbCrLf & "Card Number: " & ev.iCardNumber &
                     vbCrLf & "Device Name: " & ev.sDeviceName & vbCrLf & "Address: " & ev.iAddress
        RaiseLoggedEvent(sMSG, LOG_TYPE.DEBUG)

        If ev.iUserID < 1 Then  'For some reason some systems are getting 0 id events
            Return Nothing
        ElseIf ev.iEventTypeEnumerated = 16 OrElse
                 ev.iEventTypeEnumerated = 17 OrElse
                 ev.iEventTypeEnumerated = 111 OrElse
                 ev.iEventTypeEnumerated = 31 OrElse
                 ev.iEventTypeEnumerated = 114 OrElse
                 ev.iEventTypeEnumerated = 23 OrElse
                 ev.iEventTypeEnumerated = 25 OrElse
                 ev.iEventTypeEnumerated = 24 OrElse
                 ev.iEventTypeEnumerated = 112 Then
            act.entry_granted = False
            act.notes = "DENY"


        ElseIf ev.iEventTypeEnumerated = 15 OrElse
                 ev.iEventTypeEnumerated = 110 OrElse
                 ev.iEventTypeEnumerated = 30 OrElse
                 ev.iEventTypeEnumerated = 22 OrElse
                 ev.iEventTypeEnumerated = 20 OrElse
                 ev.iEventTypeEnumerated = 26 Then
            act.entry_granted = True
            act.notes = "ALLOW"

        Else
            Return Nothing  'Ignore events not handled.
        End If


        Dim sSQL As String = "SELECT d.id as door_id, z1.id as zone_1_id, z2.id as zone_2_id, 
                         z1.name as zone_1_name, z2.name as zone_2_name,
                         r1.id as reader_1_id, r2.id as reader_2_id 
                         FROM doors d 
                         LEFT JOIN readers r1 ON r1.id = d.external_entry_reader_id
                         LEFT JOIN readers r2 ON r2.id = d.external_exit_reader_id
                         LEFT JOIN zones z1 ON z1.id = d.zone_1_id
                         LEFT JOIN zones z2 ON z2.id = d.zone_2_id
                         WHERE d.external_data_2 = '" & ev.iAddress & "' AND d.deleted_at IS NULL"
        Dim dt = g_dbConn.GetDataTableBySQL(sSQL, conn, trans, sErr)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            act.door_id = NullToInteger(dt.Rows(0).Item("door_id"), -1)

            ' Entry (SubAddress 1) goes through the entry reader from zone 1 into zone 2. Exit
            ' (SubAddress 2) goes through the exit reader from zone 2 into zone 1. This matches
            ' how MapDoors assigns the zones.
            If ev.iSubAddress = "1" Then 'Entrance
                act.reader_id = NullToInteger(dt.Rows(0).Item("reader_1_id"), -1)
                act.zone_start_id = NullToInteger(dt.Rows(0).Item("zone_1_id"), -1)
                act.zone_start_name = NullToString(dt.Rows(0).Item("zone_1_name"), "")
                act.zone_end_id = NullToInteger(dt.Rows(0).Item("zone_2_id"), -1)
                act.zone_end_name = NullToString(dt.Rows(0).Item("zone_2_name"), "")
            ElseIf ev.iSubAddress = "2" Then 'Exit
                act.reader_id = NullToInteger(dt.Rows(0).Item("reader_2_id"), -1)
                act.zone_start_id = NullToInteger(dt.Rows(0).Item("zone_2_id"), -1)
                act.zone_start_name = NullToString(dt.Rows(0).Item("zone_2_name"), "")
                act.zone_end_id = NullToInteger(dt.Rows(0).Item("zone_1_id"), -1)
                act.zone_end_name = NullToString(dt.Rows(0).Item("zone_1_name"), "")
            End If

            ' An activity needs a destination zone, so events at doors whose zone for this
            ' direction is unset are skipped.
            If act.zone_end_id < 1 Then
                RaiseLoggedEvent("Event door has no end zone. Skipping.  Device name: " & ev.sDeviceName, LOG_TYPE.VERBOSE)
                Return Nothing

            End If
        Else
            RaiseLoggedEvent("Event door not mapped: " & ev.sDeviceName & " Error: " & sErr, LOG_TYPE.ERROR)
            Return Nothing
        End If

        ' The badge_no test in WHERE makes the LEFT JOIN behave as an inner join, so a user with
        ' no badge of this number is not found. TOP 1 picks a single row when several match.
        sSQL = "SELECT TOP 1 u.id as user_id, b.id as badge_id,
                                                          u.last_name, u.first_name
                                                          FROM users u
                                                          LEFT JOIN badges b ON b.user_id = u.id
                                                          WHERE u.deleted_at IS NULL AND u.external_id = '" & GetExternalIDPrefix() & ev.iUserID & "'
                                                          AND b.deleted_at IS NULL AND b.badge_no = '" & ev.iCardNumber & "'"
        dt = g_dbConn.GetDataTableBySQL(sSQL, conn, trans, sErr)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            act.badge_no = ev.iCardNumber
            act.badge_id = NullToInteger(dt.Rows(0)("badge_id"), -1)
            act.user_id = NullToInteger(dt.Rows(0)("user_id"), -1)
            act.user_name = NullToString(dt.Rows(0)("last_name"), "") & ", " & NullToString(dt.Rows(0)("first_name"), "")
        Else
            RaiseLoggedEvent("Failed to map Event User: " & ev.sUserName & " (" & ev.iUserID & ") Error: " & sErr, LOG_TYPE.ERROR)
            Return Nothing
        End If

        ' The event time is converted with ToUniversalTime, which treats an unspecified time as
        ' local.
        act.timestamp = ev.dtEventDateTime.ToUniversalTime

        Return act
    End Function
    ''' <summary>
    ''' Applies the same user and event type filters as MapActivity, but denied events return
    ''' Nothing because a refused badge does not move the user. The current zone becomes the door's
    ''' destination side for the event's direction. No user or badge lookup is done, so external_id
    ''' is just the prefixed Net2 user ID.
    ''' </summary>
    Private Function MapUserLastZone(ev As cPaxtonSerializableActivity, conn As DbConnection, trans As DbTransaction, ByRef serr As String) As BaseData
        Dim ulz As UserLastZoneData = New UserLastZoneData()

        Dim sMSG = "Map UserLastZone- 
                     EventID: " & ev.iEventID & vbCrLf & "EventType: " & ev.iEventTypeEnumerated & vbCrLf & "Timestamp: " & ev.dtEventDateTime & vbCrLf & "User: " & ev.sUserName & vbCrLf & "User ID: " & ev.iUserID & vbCrLf & "Card Number: " & ev.iCardNumber &
                     vbCrLf & "Device Name: " & ev.sDeviceName & vbCrLf & "Address: " & ev.iAddress
        RaiseLoggedEvent(sMSG, LOG_TYPE.DEBUG)

        If ev.iUserID < 1 Then  'For some reason some systems are getting 0 id events
            Return Nothing
        ElseIf ev.iEventTypeEnumerated = 16 OrElse
                 ev.iEventTypeEnumerated = 17 OrElse
                 ev.iEventTypeEnumerated = 111 OrElse
                 ev.iEventTypeEnumerated = 31 OrElse
                 ev.iEventTypeEnumerated = 114 OrElse
                 ev.iEventTypeEnumerated = 23 OrElse
                 ev.iEventTypeEnumerated = 25 OrElse
                 ev.iEventTypeEnumerated = 24 OrElse
                 ev.iEventTypeEnumerated = 112 Then
            Return Nothing
        ElseIf ev.iEventTypeEnumerated = 15 OrElse
                 ev.iEventTypeEnumerated = 110 OrElse
                 ev.iEventTypeEnumerated = 30 OrElse
                 ev.iEventTypeEnumerated = 22 OrElse
                 ev.iEventTypeEnumerated = 20 OrElse
                 ev.iEventTypeEnumerated = 26 Then
            'ok
        Else
            Return Nothing
        End If

        ulz.external_id = GetExternalIDPrefix() & ev.iUserID
        ulz.current_zone_timestamp = ev.dtEventDateTime.ToUniversalTime
        ulz.last_seen_timestamp = ev.dtEventDateTime.ToUniversalTime

        Dim sSQL As String = "SELECT d.id as door_id, z1.id as zone_1_id, z2.id as zone_2_id, 
                         r1.id as reader_1_id, r2.id as reader_2_id 
                         FROM doors d 
                         LEFT JOIN readers r1 ON r1.id = d.external_entry_reader_id
                         LEFT JOIN readers r2 ON r2.id = d.external_exit_reader_id
                         LEFT JOIN zones z1 ON z1.id = d.zone_1_id
                         LEFT JOIN zones z2 ON z2.id = d.zone_2_id
                         WHERE d.external_data_2 = '" & ev.iAddress & "' AND d.deleted_at IS NULL"
        Dim dt = g_dbConn.GetDataTableBySQL(sSQL, conn, trans, serr)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            If ev.iSubAddress = "1" Then 'Entrance
                ulz.last_seen_reader_id = NullToInteger(dt.Rows(0).Item("reader_1_id"), -1)
                ulz.current_zone_id = NullToInteger(dt.Rows(0).Item("zone_2_id"), -1)
            ElseIf ev.iSubAddress = "2" Then 'Exit
                ulz.last_seen_reader_id = NullToInteger(dt.Rows(0).Item("reader_2_id"), -1)
                ulz.current_zone_id = NullToInteger(dt.Rows(0).Item("zone_1_id"), -1)
            End If

            If ulz.current_zone_id < 1 Then
                RaiseLoggedEvent("Event door has no end zone. Skipping.  Device name: " & ev.sDeviceName, LOG_TYPE.VERBOSE)
                Return Nothing

            End If
        Else
            RaiseLoggedEvent("Event door not mapped: " & ev.sDeviceName & " Error: " & serr, LOG_TYPE.ERROR)
            Return Nothing
        End If


        Return ulz
    End Function
#End Region
    ''' <summary>
    ''' Replaces the watcher client. Handlers are removed from the old client before it is disposed,
    ''' then a new client is created. With doors configured, it logs in, starts monitoring each door
    ''' address, and only then attaches the event handlers. One failed door makes the result False,
    ''' so the loop redoes the whole setup a second later. With no doors configured it returns True
    ''' without logging in, so the loop stops retrying.
    ''' </summary>
    Private Function ReconnectWatchingServer()
        RaiseLoggedEvent("Reconnecting Watching Server", LOG_TYPE.DEBUG)
        Dim bSuccess As Boolean = True
        Try
            If m_WatcherClient IsNot Nothing Then
                RaiseLoggedEvent("Disposing of Watcher Client", LOG_TYPE.DEBUG)
                RemoveHandler m_WatcherClient.Net2AccessEvent, AddressOf AccessEvent
                RemoveHandler m_WatcherClient.Net2ServerDisconnected, AddressOf ServerDisconnect
                RemoveHandler m_WatcherClient.Net2ServerReconnected, AddressOf ServerReconnect
                CloseAndDisposeClient(m_WatcherClient)
            End If
            m_WatcherClient = CreateClient()
            Dim sErr As String = ""


            ' Only addresses of zero or more are passed to MonitorAcu.
            If m_lsDoorsToMonitor.Count > 0 Then
                Dim bLogin = AuthenticateUser(m_WatcherClient, sErr)
                If bLogin Then
                    For Each sDoor In m_lsDoorsToMonitor
                        Dim iAddress As Integer = -1
                        Integer.TryParse(sDoor, iAddress)
                        If iAddress > -1 Then
                            If Not m_WatcherClient.MonitorAcu(iAddress) Then
                                RaiseLoggedEvent("Failed to start monitoring ACU: " & iAddress & " Error: " & m_WatcherClient.LastErrorMessage, LOG_TYPE.ERROR)
                                bSuccess = False
                            Else
                                RaiseLoggedEvent("Successfully started monitoring ACU: " & iAddress, LOG_TYPE.VERBOSE)
                            End If
                        End If
                    Next
                    AddHandler m_WatcherClient.Net2AccessEvent, AddressOf AccessEvent
                    AddHandler m_WatcherClient.Net2ServerDisconnected, AddressOf ServerDisconnect
                    AddHandler m_WatcherClient.Net2ServerReconnected, AddressOf ServerReconnect
                Else
                    RaiseLoggedEvent("Watcher Log in failed: " & bLogin, LOG_TYPE.ERROR)
                    bSuccess = False
                End If

            End If

        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent("Failed to Reconnect Watching Server: " & ex.Message, LOG_TYPE.ERROR)
        End Try

        Return bSuccess
    End Function
    Private Sub ServerDisconnect(ByVal sender As Object, ByVal e As Net2OemDisconnectedEventArgs)
        RaiseLoggedEvent("Server Disconnect", LOG_TYPE.DEBUG)

    End Sub
    ''' <summary>
    ''' Flags the watcher loop to build a new client on its next pass instead of reusing this one.
    ''' ServerDisconnect only logs.
    ''' </summary>
    Private Sub ServerReconnect(ByVal sender As Object, ByVal e As Net2OemReconnectedEventArgs)
        RaiseLoggedEvent("Server Reconnect", LOG_TYPE.DEBUG)
        m_bReconnectServer = True

    End Sub
    ''' <summary>
    ''' Stores the event unmapped, wrapped in cPaxtonSerializableActivity. It goes to the message
    ''' queue when that is enabled; otherwise it goes to the database under its event ID, for
    ''' activities if enabled, else for occupancy. Mapping happens later in
    ''' ProcessMessageQueueSoftwareEvent or ProcessSoftwareEvent.
    ''' </summary>
    Private Sub AccessEvent(ByVal sender As Object, ByVal e As IEventView)

        Dim sErr = ""
        RaiseLoggedEvent("Access Event Recieved", LOG_TYPE.DEBUG)
        If e IsNot Nothing Then
            Dim ev As cPaxtonSerializableActivity = New cPaxtonSerializableActivity(e)
            If m_bEnableMSMQ Then
                InsertSoftwareEventObjectIntoMessageQueue(ev, sErr, False)  'Just pass it to the generic MSMQ process
            Else
                If m_bActivitiesFromDM Then
                    InsertSoftwareEventObjectIntoDatabase(ev, LISTS.ACTIVITIES, False, sErr, CStr(e.EventId), False)
                ElseIf m_bPullOccupancy Then
                    InsertSoftwareEventObjectIntoDatabase(ev, LISTS.USERS_LAST_ZONE, False, sErr, CStr(e.EventId), False)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Logs every field of the event at verbose level and changes no state.
    ''' </summary>
    Private Sub DoorStatusChangedEvent(ByVal sender As Object, ByVal e As IEventView)

        Dim sErr = ""
        RaiseLoggedEvent("What does this do???" & vbCrLf & sender.ToString & vbCrLf & "Device Name: " & e.DeviceName & vbCrLf & "Details: " & e.Details & vbCrLf & "Event Description: " & e.EventDescription & vbCrLf & "ACU Status: " & CInt(e.AcuStatus) & vbCrLf & "Address: " & e.Address & vbCrLf & "Event Type: " & CInt(e.EventType), LOG_TYPE.VERBOSE)

    End Sub

    ''' <summary>
    ''' Writes a local activity back to Net2 as an event record, using the OemClient passed in
    ''' objArg. The user's Net2 ID is the local external_id with its prefix removed. Granted and
    ''' denied activities use different event type and subtype codes, and the scan time goes into
    ''' the details text as local time.
    ''' </summary>
    Public Overrides Function AddActivity(obj As Ralvaria.Models.ActivityData, objArg As Object, ByRef sErr As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT
        Dim bResult As modXPEModelDataTypes.ACTIVITY_RESULT
        Dim client As OemClient = CType(objArg, OemClient)
        Try


            Dim sUserExternalID As String = RemoveDMPrefix(NullToString(g_dbConn.GetFieldFromID(obj.user_id, "users", "external_id", "", conn, trans, "id", "", True), ""))
            Dim iCardNumber As Integer = -1
            Dim eventType As Net2EventTypes = CType(0, Net2EventTypes)
            Dim eventSubType As Net2EventSubTypes = CType(0, Net2EventSubTypes)

            Dim sAdditionalDetails As String = ""


            If obj.entry_granted Then
                sAdditionalDetails = "XPressEntry Handheld Activity. Scan Time: " & obj.timestamp.ToLocalTime.ToString("yyyy-MM-dd hh:mm:ss tt")
                eventType = CType(20, Net2EventTypes)
                eventSubType = CType(0, Net2EventSubTypes)

            Else
                sAdditionalDetails = "XPressEntry Handheld Activity. Scan Time: " & obj.timestamp.ToLocalTime.ToString("yyyy-MM-dd hh:mm:ss tt")

                eventType = CType(23, Net2EventTypes)
                eventSubType = CType(22, Net2EventSubTypes)

            End If

            Dim sBadgeExternalID As String = ""
            ' A badge number that is not an integer leaves iCardNumber at 0.
            Integer.TryParse(obj.badge_no, iCardNumber)

            Dim iDoorAddress As Integer = -1

            Dim sReaderExternalID = CStr(obj.reader_id)

            ' Only an activity that crosses zones reads the door's Net2 address and sub address.
            ' Otherwise address -1 and sub address 0 are sent.
            If obj.zone_start_id <> obj.zone_end_id Then
                Dim dr As DataRowCollection = g_dbConn.GetDataRowsBySQL("SELECT * FROM doors WHERE id=" & obj.door_id, conn, trans, sErr)
                If dr Is Nothing Then Return modXPEModelDataTypes.ACTIVITY_RESULT.FAILED_DB_ERROR
                If dr.Count <> 1 Then
                    sErr = "Activity invalid doors data."
                    Return modXPEModelDataTypes.ACTIVITY_RESULT.FAILED_NOT_ADDED
                Else
                    iDoorAddress = NullToInteger(dr(0)("external_data_2"), -1)
                    Dim iZone2 As Integer = NullToInteger(dr(0)("zone_2_id"), -1)
                    ' Sub address 1 is used when the activity ends in the door's zone 2, the entry
                    ' direction set by MapDoors; otherwise 2. For example, zone_end_id 8 on a door
                    ' with zone_2_id 8 gives 1.
                    If iZone2 = obj.zone_end_id Then 'Walk into Zone 2
                        Dim sEntryExternal As String = NullToString(dr(0)("external_entry_reader_id"), "")
                        sBadgeExternalID = "1"
                    Else
                        Dim sExitExternal As String = NullToString(dr(0)("external_exit_reader_id"), "")
                        sBadgeExternalID = "2"
                    End If

                End If
            End If
            Dim iUsername As Integer = -1
            Dim iGroupID = -1
            Dim iTimezoneID = -1
            ' When the client refuses the record, the method returns FAILED_ENTIRE_TRANS with the
            ' client's last error.
            If Not client.AddEventRecord(eventType, eventSubType, iDoorAddress, If(sBadgeExternalID = "", CShort(0), CShort(sBadgeExternalID)), sUserExternalID, iCardNumber, sAdditionalDetails, iUsername, -1, iGroupID, iTimezoneID) Then
                sErr = "Event Add failed: " & client.LastErrorMessage
                Return modXPEModelDataTypes.ACTIVITY_RESULT.FAILED_ENTIRE_TRANS
            End If

            Return modXPEModelDataTypes.ACTIVITY_RESULT.SUCCESS
        Catch ex As Exception
            sErr = GetExceptionText(ex, 25)
            Return modXPEModelDataTypes.ACTIVITY_RESULT.FAILED_ENTIRE_TRANS
        End Try

    End Function

    ''' <summary>
    ''' Each call opens a separate client to the configured address and port. The caller owns it and
    ''' releases it with CloseAndDisposeClient.
    ''' </summary>
    Private Function CreateClient() As OemClient
        Return New OemClient(m_Address, m_iPort)
    End Function
    ''' <summary>
    ''' c is passed ByVal, so setting it to Nothing leaves the caller's variable, such as
    ''' m_WatcherClient, still pointing at the disposed client.
    ''' </summary>
    Private Sub CloseAndDisposeClient(ByVal c As OemClient)
        If c IsNot Nothing Then
            c.Dispose()
            c = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Login takes an operator ID, so the operator list is searched for the configured user name
    ''' and the first match is authenticated with the password. A wrong password sets "Incorrect
    ''' Password". If no operator name matches, it returns False with sErr unchanged. A failed list
    ''' read sets sErr to the client's last error.
    ''' </summary>
    Private Function AuthenticateUser(c As OemClient, ByRef sErr As String) As Boolean
        Dim ops As IOperators = c.GetListOfOperators()
        If ops IsNot Nothing Then


            Dim dict As Dictionary(Of Integer, String) = ops.UsersDictionary()
            For Each item In dict.Keys
                Dim s = dict(item)
                If s = Me.m_UserName Then
                    Dim d = c.AuthenticateUser(item, Me.m_Password)
                    If d Is Nothing Then
                        sErr = "Incorrect Password"
                        Return False
                    Else
                        Return True
                    End If
                End If
            Next

        Else
            sErr = c.LastErrorMessage
        End If

        Return False

    End Function

    ''' <summary>
    ''' Creates a client only to check the login. Finally disposes it even if login throws, and the
    ''' outer Catch turns creation or login exceptions into False with the message.
    ''' </summary>
    Public Function TestConnect(ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = True
        Try
            Dim c = CreateClient()
            Try
                bSuccess = AuthenticateUser(c, sErr)
            Finally
                If c IsNot Nothing Then
                    c.Dispose()
                    c = Nothing
                End If
            End Try
        Catch ex As Exception
            bSuccess = False
            sErr = ex.Message
        End Try


        Return bSuccess

    End Function

    ''' <summary>
    ''' Day numbers run from Monday as 0 to Sunday as 6. Each slot sets one weekday flag, and values
    ''' outside 0 to 6 set none.
    ''' </summary>
    Private Sub GetDayFromPaxtonDay(ByRef tzIntervalData As TimezoneIntervalData, slot As ITimeslot)
        Select Case slot.DayNo()
            Case 6
                tzIntervalData.sunday = True
            Case 0
                tzIntervalData.monday = True
            Case 1
                tzIntervalData.tuesday = True
            Case 2
                tzIntervalData.wednesday = True
            Case 3
                tzIntervalData.thursday = True
            Case 4
                tzIntervalData.friday = True
            Case 5
                tzIntervalData.saturday = True
        End Select
    End Sub
End Class
