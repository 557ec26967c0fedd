Imports System.ComponentModel
Imports System.Data.Common
Imports DataManagerBase
Imports OpenOptions.dnaFusion.Flex.V1
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Partial Public Class OpenOptionsDataManager
    Inherits cBaseDataManager

#Region "Data Members"

#End Region

#Region "Update Functions"
    ''' <summary>
    ''' Maps hardware doors into readers, then doors, and raises removed and updated events for
    ''' each. Returns False when GetDoors yields Nothing or anything throws. Events already
    ''' raised before an exception are not undone.
    ''' </summary>
    Private Function UpdateDoorsAndReaders() As Boolean

        Dim blnReturn = True

        'Readers
        Dim lsReaders As New List(Of BaseData)
        Dim lsReadersRemoved As New List(Of BaseData)

        'Doors
        Dim lsDoors As New List(Of BaseData)
        Dim lsDoorsRemoved As New List(Of BaseData)

        Dim conn As DbConnection = Nothing

        'Refresh doors and zones and dsu database objects
        Try
            ' Both passes below walk this one list, so readers and doors come from the same
            ' snapshot.
            Dim alDoors = GetDoors()

            If Not alDoors Is Nothing Then
                ' first we will convert our doors to our legacy format of BaseData
                For Each lnDoorx In alDoors
                    Dim objMap As BaseData = Nothing
                    objMap = MapReader(lnDoorx)
                    If Not objMap Is Nothing Then
                        lsReaders.Add(objMap)
                    End If
                Next

                'Get deleted Readers
                lsReadersRemoved = GetDeletedRecords("readers", lsReaders, True, Nothing)

                'Raise Readers Deleted
                If lsReadersRemoved.Count > 0 Then
                    Me.RaiseReadersRemoved(lsReadersRemoved)
                End If

                'Raise Readers Updated
                If lsReaders.Count > 0 Then
                    Me.RaiseReadersUpdated(lsReaders)
                End If

                ' Conn & check whether we have a riser reader pair
                conn = g_dbConn.CreateDbConnection()
                conn.Open()
                Dim htUniqueReaderPairs As New Hashtable
                'Hashtable allows us to preprocess easier.
                For Each door In alDoors
                    ' A PairReader below 1 means an unpaired door.
                    If door.PairReader < 1 Then
                        'This door has no paired reader.  Process it normally.
                        Dim objMap As BaseData = Nothing
                        objMap = MapDoor(door, conn)
                        If Not objMap Is Nothing Then
                            lsDoors.Add(objMap)
                        End If
                    ElseIf htUniqueReaderPairs.ContainsKey(door.PairReader & "_" & door.Controller) Then
                        'The other door of this pair was already added to the hashtable.  Merge them and process the pair of doors as one door.
                        Dim objMap As BaseData = Nothing
                        ' The first door of a pair is stored under its own DoorID, e.g. DoorID
                        ' 5 on controller 2 gives "5_2". Its partner, whose PairReader is 5 on
                        ' controller 2, finds it here. Only this second door triggers the
                        ' mapping, which merges both into one record. A door whose partner
                        ' never appears in alDoors is not added to lsDoors.
                        objMap = MapDoor(door, CType(htUniqueReaderPairs(door.PairReader & "_" & door.Controller), DNADoor), conn)
                        If Not objMap Is Nothing Then
                            lsDoors.Add(objMap)
                        End If
                    Else
                        'The door is a reader with a reader pair.  The other door in the pair may not have been enumerated yet.  Add this reader to the hashtable.
                        htUniqueReaderPairs(door.DoorID & "_" & door.Controller) = door
                    End If
                Next

                'Get deleted Doors
                lsDoorsRemoved = GetDeletedRecords("doors", lsDoors, True, Nothing)

                'Raise Doors Deleted
                If lsDoorsRemoved.Count > 0 Then
                    Me.RaiseDoorsRemoved(lsDoorsRemoved)
                End If

                'Raise Doors Updated
                If lsDoors.Count > 0 Then
                    Me.RaiseDoorsUpdated(lsDoors)
                End If
            Else
                ' we failed to obtain any hardware data ( the call returned null )
                blnReturn = False
            End If

        Catch lexc As Exception
            ' The exception is swallowed; callers see only the False result.
            blnReturn = False
        Finally
            ' Runs on success and failure alike, so the connection opened for MapDoor is
            ' always released.
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        Return blnReturn


    End Function

    ''' <summary>
    ''' Rebuilds access level groups and access levels as one "groups" set and raises removed
    ''' and updated events for it. A Nothing result from either fetch throws in its loop, which
    ''' is caught, and the method returns False.
    ''' </summary>
    Private Function UpdateAccessGroups() As Boolean

        Dim blnReturn = True

        Dim lsGroupsData As New List(Of BaseData)
        Dim lsGroupsRemoved As New List(Of BaseData)

        Dim lsAccessLevelGroupData As New List(Of BaseData)
        Dim lsAccessLevelGroupsRemoved As New List(Of BaseData)

        Dim lsAccessLevelData As New List(Of BaseData)
        Dim lsAccessLevelRemoved As New List(Of BaseData)

        Dim lsCardAccessLevelData As New List(Of BaseData)
        Dim lsCardAccessLevelRemoved As New List(Of BaseData)

        Dim conn As DbConnection = Nothing

        'Refresh Access Groups database objects
        Try

#Region "Access Level Types"

            Dim alAccessGroups As List(Of DNAAccessLevelGroup) = Nothing
            alAccessGroups = GetAccessLevelGroups()

            'first we will convert our groups to our legacy format of GroupData, should not save to DB from here.  Caller function 'does stuff with the data.
            For Each lnGroupx In alAccessGroups
                Dim objMap As GroupData = MapGroups(lnGroupx)
                'then if the object is not nothing and if our requested group list is > 0 & that group list contains the group we return it.
                If Not objMap Is Nothing AndAlso ((m_lsGroupsToPull.Count > 0 And m_lsGroupsToPull.Contains(objMap.external_id)) Or (m_lsGroupsToPull.Count = 0)) Then
                    lsAccessLevelGroupData.Add(objMap)
                End If
            Next

#End Region


#Region "Access Levels"

            Dim alAccessLevels As List(Of DNAAccessLevel) = Nothing
            alAccessLevels = GetAccessLevels()

            ' first we will convert our access levels to our legacy format of GroupData, should not save to DB from here.  Caller function 'does stuff with the data.
            For Each lnGroupx In alAccessLevels
                Dim objMap As GroupData = MapGroups(lnGroupx)
                ' then if the object is not nothing and if our requested group list is > 0 & that group list contains the group we return it.
                If Not objMap Is Nothing AndAlso ((m_lsGroupsToPull.Count > 0 And m_lsGroupsToPull.Contains(objMap.external_id)) Or (m_lsGroupsToPull.Count = 0)) Then
                    lsAccessLevelData.Add(objMap)
                End If
            Next


#End Region

            ' Groups and levels go into one list so the deletion check below sees both kinds
            ' together. Checking either alone would report the other kind as removed.
            lsGroupsData.AddRange(lsAccessLevelGroupData)
            lsGroupsData.AddRange(lsAccessLevelData)

            'Get deleted Groups
            lsGroupsRemoved = GetDeletedRecords("groups", lsGroupsData, True, Nothing)

            'Raise Groups Deleted
            If lsGroupsRemoved.Count > 0 Then
                Me.RaiseGroupsRemoved(lsGroupsRemoved)
            End If

            'Raise Groups Updated
            If lsGroupsData.Count > 0 Then
                Me.RaiseGroupsUpdated(lsGroupsData)
            End If

        Catch lexc As Exception
            Dim msg = lexc.Message
            blnReturn = False
        Finally
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        Return blnReturn

    End Function

    ''' <summary>
    ''' Rebuilds the reader links of every stored level and group. With a non-empty lGRData,
    ''' only those groups are fetched and removal detection is skipped. An empty or Nothing list
    ''' fetches everything.
    ''' </summary>
    Private Function UpdateGroupsReaders(Optional ByRef sErr As String = "", Optional ByVal lGRData As List(Of Ralvaria.Models.BaseData) = Nothing) As Boolean
        RaiseLoggedEvent("Begin Updating Groups Readers", LOG_TYPE.INFORMATION)

        Dim blnReturn = True
        Dim blnPartialFetch = False
        Dim flexHardware As IFlexV1_Hardware_Async = Nothing
        Dim lsGRData As New List(Of BaseData)
        Dim lGDWPullBySQL As String =
            "SELECT external_id, external_data, external_data_2, id, name FROM groups WHERE deleted_at Is NULL And external_id Is Not NULL And " _
            & "(external_data = 'level' OR external_data = 'group')"


        If lGRData IsNot Nothing AndAlso lGRData.Count > 0 Then

            blnPartialFetch = True

            Dim sId As String = ""

            For Each GrData As Ralvaria.Models.BaseData In lGRData
                ' Each id becomes a quoted SQL literal with quotes doubled, e.g. O'Brien
                ' becomes 'O''Brien'. A Nothing id becomes ''.
                sId = sId & "'" & ("" & GrData.external_id).Replace("'", "''") & "',"
            Next

            ' Always true when lGRData has items. The guard only keeps TrimEnd and the IN
            ' clause off an empty string.
            If sId.Length > 0 Then
                sId = sId.TrimEnd(","c)
                lGDWPullBySQL = lGDWPullBySQL & " And external_id IN(" & sId & ")"
            End If

        End If

        Dim timer As Stopwatch = New Stopwatch()
        timer.Start()

        RaiseLoggedEvent(lGDWPullBySQL, LOG_TYPE.VERBOSE)

        Try
            ' sErr is passed ByRef, so a query error text can reach the failure log even
            ' without an exception.
            Dim Groups As DataTable = Me.g_dbConn.GetDataTableBySQL(lGDWPullBySQL, Nothing, Nothing, sErr)
            'scan through all the access groups and get the readers

            If Groups IsNot Nothing Then
                For i = 0 To Groups.Rows.Count - 1

                    Dim loadedGroup As DataRow = Groups.Rows(i)
                    Dim name As String = NullToString(loadedGroup.Item("name"), "")
                    Dim groupID As Integer = NullToInteger(loadedGroup.Item("id"), -1)
                    Dim sExternalGroupId = NullToString(loadedGroup.Item("external_id"), "")
                    Dim zoneId = NullToString(loadedGroup.Item("external_data_2"), "")

                    ' For a level, external_id holds "group:controller", e.g. "12:3" gives
                    ' group 12 and controller 3. The access level number comes from
                    ' external_data_2. A value without ':' or with non-numeric parts throws,
                    ' which aborts the whole update.
                    If (NullToString(loadedGroup.Item("external_data"), "") = "level") Then
                        Dim iGroupId As Integer = CInt(RemoveDMPrefix(sExternalGroupId).Split(":"c)(0))
                        Dim sControllerId As String = sExternalGroupId.Split(":"c)(1)

                        ' This call will not see any new readers coming online... a potential bug and threadline concern
                        Dim lGroupMembers As List(Of DNAAccessLevelMember) = GetDoorsFromAccessLevel(CInt(zoneId), CInt(sControllerId), flexHardware)

                        For Each GroupMember In lGroupMembers
                            Dim GrData As GroupReaderData = MapGroupsReaders(GroupMember, iGroupId, groupID, Nothing)
                            If GrData IsNot Nothing Then
                                lsGRData.Add(GrData)
                                ' Logs every m_iIncrementRecords mapped links, e.g. at 500,
                                ' 1000 and 1500 when the interval is 500.
                                If lsGRData.Count Mod m_iIncrementRecords = 0 Then
                                    RaiseLoggedEvent("Downloaded " & lsGRData.Count & " groups_readers " & timer.ElapsedMilliseconds & " Milliseconds elapsed", LOG_TYPE.debug)
                                End If
                            End If
                        Next

                    ElseIf (NullToString(loadedGroup.Item("external_data"), "") = "group") Then
                        ' For a group, only the part after ':' is used, as the zone id passed
                        ' to the member lookup.
                        Dim iGroupZoneId As Integer = CInt(sExternalGroupId.Split(":"c)(1))
                        Dim lAccessLevelMembers As List(Of DNAAccessLevel) = GetAccessLevelMembersFromGroup(iGroupZoneId, flexHardware)

                        If lAccessLevelMembers IsNot Nothing AndAlso lAccessLevelMembers.Count > 0 Then
                            For Each accessLevelMember As DNAAccessLevel In lAccessLevelMembers
                                Dim iAccessLevelId As Integer = accessLevelMember.AccessLevel
                                Dim sControllerId = accessLevelMember.ID

                                ' This call will not see any new readers coming online... a potential bug and threadline concern
                                Dim lGroupMembers As List(Of DNAAccessLevelMember) = GetDoorsFromAccessLevel(iAccessLevelId, accessLevelMember.Controller, flexHardware)

                                For Each GroupMember As DNAAccessLevelMember In lGroupMembers
                                    ' The link is recorded under the access level id, not the
                                    ' group's own external id, while groupID ties it to the
                                    ' local group row.
                                    Dim GrData As GroupReaderData = MapGroupsReaders(GroupMember, iAccessLevelId, groupID, Nothing)
                                    If GrData IsNot Nothing Then
                                        lsGRData.Add(GrData)
                                        If lsGRData.Count Mod m_iIncrementRecords = 0 Then
                                            RaiseLoggedEvent("Downloaded " & lsGRData.Count & " groups_readers " & timer.ElapsedMilliseconds & " Milliseconds elapsed", LOG_TYPE.debug)
                                        End If
                                    End If
                                Next

                            Next

                        End If

                    End If
                Next
            End If

            timer.Stop()

            ' A partial fetch holds only a subset of links. Comparing it with the whole table
            ' would report every other link as removed.
            If Not blnPartialFetch Then
                'don't look for deleted records if just doing a partial update

                'Get deleted GroupsReaders records
                Dim lsGRRemovedData = GetDeletedRecords("groups_readers", lsGRData, True, Nothing)

                If lsGRRemovedData.Count > 0 Then
                    Me.RaiseGroupsReadersRemoved(lsGRRemovedData)
                End If
            End If

            'Raise GroupsReaders Updated
            If lsGRData.Count > 0 Then
                Me.RaiseGroupsReadersUpdated(lsGRData)
            End If

        Catch lexc As Exception
            ' Passes the exception text back to the caller through the ByRef sErr.
            sErr = lexc.Message
            blnReturn = False
        End Try

        If blnReturn Then
            RaiseLoggedEvent("End Update Groups Readers.  Milliseconds elasped: " & timer.ElapsedMilliseconds, LOG_TYPE.INFORMATION)
        Else
            RaiseLoggedEvent("End Update Groups Readers.  Failure-  " & sErr & vbCrLf & "Milliseconds elasped: " & timer.ElapsedMilliseconds, LOG_TYPE.error)
        End If

        Return blnReturn

    End Function

    ''' <summary>
    ''' Rebuilds each credential's group and level assignments and raises them in batches. A
    ''' Nothing lUData does a full pull with one table-wide removal check at the end. Any
    ''' non-Nothing list is a partial pull, with removals checked per user, and an empty list
    ''' returns True without work.
    ''' </summary>
    Public Function UpdateGroupsUsers(Optional ByRef sErr As String = "",
                                     Optional ByVal lUData As List(Of BaseData) = Nothing) As Boolean
        RaiseLoggedEvent("Begin Updating Groups Users", LOG_TYPE.INFORMATION)

        Dim blnReturn = True
        Dim blnPartialFetch As Boolean = False
        Dim flexClient As IFlexV1 = Nothing
        Dim blnAllGoodGroupData As Boolean = True

        Dim lsGUData As New List(Of BaseData)
        Dim lsGURemovedData As New List(Of BaseData)
        Dim lsGUPartial As New List(Of BaseData)
        Dim lGUPullBySQL As String =
            "SELECT u.id, b.external_id FROM badges b LEFT JOIN users u ON u.id = b.user_id WHERE b.external_id Is Not NULL And b.deleted_at Is NULL " _
            & "And u.deleted_at Is NULL AND u.id IS NOT NULL"

#Region "Raise events for Groups To/From Users"

        ' at this point we will not raise an event.  The orginal intention of this method was to add/remove user associations with groups (access levels).
        ' This will not work with Honeywell given the current functionality ( adding/removing users to groups) since hup isnt implimented on all devices
        ' i.e, You couldnt add a user to a group in DNA Fusion and it would replicate to a door or reader since they arent designed to communicate together in this way.
        ' This does however change the likely hood of the numbber of events that will be raised. Given that hup is not used on remote network devices (doors/readers) and
        ' Remote access levels are opperating on a schedule on the remote network devices... there will be times when you add a card on one part of the network and it will take small, unpredicatble, amount of time for all the devices
        ' to sync through hup & get the access level changes and to honor actions refelected by the access levels.
        ' 
        ' As a result, this function will now raise a RaiseGroupsUserUpdated() event for each credntial (user).  The Neuron side of the plugin will not need to handle this
        ' Differently from other devices since hup will not be applied with Honeywell from the server to these other network devices; we may receive a large number of these
        ' which may take a different logging and or error handling approach.  However, given this event will be raised and handled correctly; there be no code breaking in this release for Honeywwell but
        ' may be more an enhancement in the future to change the workflow / approach of when the events will be handled on the neuron side of the plugin.
        ' 

#End Region

        ' Count >= 0 always holds here, so any non-Nothing list counts as a partial fetch.
        If Not lUData Is Nothing AndAlso lUData.Count >= 0 Then
            blnPartialFetch = True
            If lUData.Count = 0 Then
                Return True
            End If
            Dim sId As String = ""

            For Each UData As BaseData In lUData
                sId = sId & "'" & (GetExternalIDPrefix() & UData.external_id).Replace("'", "''") & "',"
            Next

            If sId.Length > 0 Then
                sId = sId.TrimEnd(","c)
                ' The filter is on the user's external_id, while the selected external_id is
                ' the badge's. lUData is therefore matched by user, and each of that user's
                ' badges is processed.
                lGUPullBySQL = lGUPullBySQL & " And u.external_id IN(" & sId & ")"
            End If

        End If

        Dim timer As Stopwatch = New Stopwatch
        timer.Start()

        Dim conn As DbConnection = Nothing

        Try
            ' Only a partial fetch opens a connection. It is shared by the query and the
            ' per-user removal check; a full fetch passes Nothing to both.
            If blnPartialFetch Then
                conn = Me.g_dbConn.CreateDbConnection()
                conn.Open()
            End If

            ' A Nothing table makes the loop throw; the exception is caught and the update
            ' fails.
            Dim credentials As DataTable = Me.g_dbConn.GetDataTableBySQL(lGUPullBySQL, conn, Nothing, sErr)

            'scan through all the credentials and get their access groups and levels

            For i = 0 To credentials.Rows.Count - 1
                Dim currentCard As DataRow = credentials.Rows(i)
                Dim userId As Integer = NullToInteger(currentCard.Item("id"), -1)
                Dim sCredExternalID As String = NullToString(currentCard.Item("external_id"), "")
                Dim currentCredGroupInfo As New List(Of BaseData)

                ' Skips rows lacking a user or a badge id, since neither lookup nor mapping
                ' can proceed without them.
                If userId < 1 OrElse sCredExternalID = "" Then Continue For

                ' get the access groups information
                Dim lsGroups As List(Of DNAAccessLevelGroup) = GetAccessGroupsAssignedToCredential(CInt(RemoveDMPrefix(sCredExternalID)), flexClient)


                ' Per-user removals are computed only if both lookups returned a list. A
                ' failed lookup would otherwise make that user's stored assignments look
                ' removed.
                Dim bGoodGroupData As Boolean = True

                If lsGroups IsNot Nothing Then
                    For Each hwGroup As DNAAccessLevelGroup In lsGroups
                        Dim objMap As GroupUserData = MapGroupsUsers(hwGroup, userId, Nothing)

                        If objMap IsNot Nothing Then
                            currentCredGroupInfo.Add(objMap)
                        End If

                    Next

                Else
                    ' The call to get a groups information failed.  We need to flag this event and not allow
                    ' a deleted record to occur which could produce in incorrectly formatted GroupsUsers object
                    ' in our web service.  I will not log to the Neuron as this is not fatal and will only occur if some event failed
                    ' or some issue with communication, not with a configuration of incorrect data in the DNA Fusion front end.
                    bGoodGroupData = False
                End If

                Dim lsAccessLevels As List(Of DNACardAccessLevel) = GetAccessLevelsAssignedToCredential(CInt(RemoveDMPrefix(sCredExternalID)), flexClient)
                If lsAccessLevels IsNot Nothing Then
                    For Each hwGroup As DNACardAccessLevel In lsAccessLevels
                        Dim objMap As GroupUserData = MapGroupsUsers(hwGroup, userId, Nothing)

                        If objMap IsNot Nothing Then
                            currentCredGroupInfo.Add(objMap)
                        End If
                    Next
                Else
                    ' The call to get a groups information failed.  We need to flag this event and not allow
                    ' a deleted record to occur which could produce in incorrectly formatted GroupsUsers object
                    ' in our web service.  I will not log to the Neuron as this is not fatal and will only occur if some event failed
                    ' or some issue with communication, not with a configuration of incorrect data in the DNA Fusion front end.
                    bGoodGroupData = False
                End If

                If Not bGoodGroupData Then blnAllGoodGroupData = False

                ' Get deleted removed data
                If blnPartialFetch And bGoodGroupData Then

                    Dim lsCurrentRemoved As List(Of BaseData) = Me.GetDeletedGroupsUserRecords(currentCredGroupInfo, userId, conn)
                    If lsCurrentRemoved.Count > 0 Then
                        lsGURemovedData.AddRange(lsCurrentRemoved)
                    End If
                End If

                If currentCredGroupInfo.Count > 0 Then
                    lsGUData.AddRange(currentCredGroupInfo)
                End If

                'should cause the callbacks to flush our current data.
                If lsGUData.Count > 1000 Then
                    'the system cannot hold this structure with more than x records; raise and destroy
                    RaiseGroupsUsersUpdated(lsGUData)

                    ' lsGUData holds only GroupUserData objects, so this cast holds.
                    For Each objGuData As GroupUserData In lsGUData
                        Dim GU As New BaseData
                        GU.external_id = objGuData.external_id
                        lsGUPartial.Add(GU)
                    Next

                    lsGUData.Clear()

                End If

                ' i is zero-based, so the first credential is always logged.
                If i Mod m_iIncrementRecords = 0 Then
                    RaiseLoggedEvent("Pulled Access Levels for " & i & "/" & credentials.Rows.Count & " credentials", LOG_TYPE.debug)
                End If

            Next


            timer.Stop()

        Catch ex As Exception
            sErr = ex.Message
            blnReturn = False
        Finally
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        'Anything left unchecked? 

        If lsGUData.Count > 0 Then
            'the system cannot hold this structure with more than x records; raise and destroy
            RaiseGroupsUsersUpdated(lsGUData)

            For Each objGuData As GroupUserData In lsGUData
                Dim GU As New BaseData
                GU.external_id = objGuData.external_id
                lsGUPartial.Add(GU)
            Next

            lsGUData.Clear()
        End If

        ' Get deleted removed data
        'skip deleted check if we are partial fetching (doing incremental update)
        If blnReturn Then
            If Not blnPartialFetch AndAlso blnAllGoodGroupData Then

                'Get deleted GroupsUsers records
                Dim lsAllRemovedData = GetDeletedRecords("groups_users", lsGUPartial, True, Nothing)

                If lsAllRemovedData.Count > 0 Then
                    Me.RaiseGroupsUsersRemoved(lsAllRemovedData)

                End If

            ElseIf lsGURemovedData.Count > 0 Then
                Me.RaiseGroupsUsersRemoved(lsGURemovedData)
            End If
        End If

        If blnReturn Then
            RaiseLoggedEvent("End Update Groups Users.  Milliseconds elasped: " & timer.ElapsedMilliseconds, LOG_TYPE.INFORMATION)
        Else
            RaiseLoggedEvent("End Update Groups Users- Failure-  " & sErr & vbCrLf & "Milliseconds elasped: " & timer.ElapsedMilliseconds, LOG_TYPE.error)
        End If

        Return blnReturn
    End Function

    ''' <summary>
    ''' Raises picture updates for the given users, or for all users when lUData is Nothing. An
    ''' empty list returns True at once.
    ''' </summary>
    Private Function UpdatePictures(Optional ByRef sErr As String = "",
                                   Optional ByVal lUData As List(Of BaseData) = Nothing) As Boolean

        RaiseLoggedEvent("Begin Updating Pictures", LOG_TYPE.INFORMATION)

        Dim blnReturn = True

        'We will only get the list of users that are passed in.  If no list is passed in- get all the users
        Dim sPULL_DATA_BY_SQL = "SELECT external_id, id FROM users WHERE external_id IS NOT NULL AND external_id <> '' AND deleted_at IS NULL"

        If Not lUData Is Nothing Then
            If lUData.Count = 0 Then
                Return True
            End If

            Dim sId As String = ""

            For Each UData As BaseData In lUData
                ' Same quoting as the other partial fetches: stored (prefixed) ids, quotes doubled,
                ' and a Nothing id becomes the prefix alone.
                sId = sId & "'" & (GetExternalIDPrefix() & UData.external_id).Replace("'", "''") & "',"
            Next

            If sId.Length > 0 Then
                sId = sId.TrimEnd(","c)
                sPULL_DATA_BY_SQL = sPULL_DATA_BY_SQL & " And external_id IN(" & sId & ")"
            End If

        End If

        ' note people with more than 2 badges will have duplicate pictures, which is resolved in the webservice with the use of a 
        ' unique constraint, which then does a replace
        ' get the distinct id's and pull the pic based on that feld otherwise we are pulling duplicates and then later attempting 
        ' to insert the image for the same person twice.

        Dim timer As System.Diagnostics.Stopwatch = New System.Diagnostics.Stopwatch

        timer.Start()

        ' GenericMultiThreadedGet is given the query, the worker and both raise callbacks, and
        ' returns the count for the log line below.
        Dim total = GenericMultiThreadedGet(sPULL_DATA_BY_SQL, New DoWorkEventHandler(AddressOf bw_DoWorkPictures), "pictures", New DelegateRecordsUpdated(AddressOf RaisePicturesUpdated), New DelegateRecordDeleted(AddressOf RaisePicturesRemoved), timer)

        timer.Stop()
        RaiseLoggedEvent(timer.ElapsedMilliseconds & " Milliseconds to get " & total & " pictures", LOG_TYPE.INFORMATION)


        ' blnReturn is never set to False in this method, so after the early exit it always
        ' returns True and logs the success message.
        If blnReturn Then
            RaiseLoggedEvent("End Update Pictures- Milliseconds elasped: " & timer.ElapsedMilliseconds, LOG_TYPE.INFORMATION)
        Else
            RaiseLoggedEvent("End Update Pictures- Failure-  " & sErr & vbCrLf & "Milliseconds elasped:  " & timer.ElapsedMilliseconds, LOG_TYPE.error)
        End If

        Return blnReturn

    End Function
#End Region

End Class
