' Synchronizes access-control data from the Feenics Keep web API into the local database, using
' the events and mapping helpers of the inherited data manager. The driver first passes settings
' through SetSettings, and GetStatus then logs in with the stored credentials. The full, partial
' and single-table updates call per-list routines, which read local external_id mappings, fetch
' remote records synchronously through AsyncContext.Run, map them, and raise Updated events and
' then Removed events. Activities are pulled page by page until a page comes back empty. Occupancy
' is collected across every local area and raised as one batch.
Imports DataManagerBase
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports Ralvaria.Utilities.Logging
Imports System.Collections.Generic
Imports System.Drawing
Imports Ralvaria.Models
Imports Feenics.Keep.WebApi.Wrapper
Imports Feenics.Keep.WebApi.Model
Imports Ralvaria.Utilities
Imports FeenicsMQTT
Imports Nito.AsyncEx
Imports MongoDB.Bson

Partial Public Class FeenicsDataManager
    Inherits cBaseDataManager
    'BEGIN DATAMANAGER INTERFACE IMPLEMENTATION

    'Must implement

#Region "Instance Variables"
    ''' <summary>
    ''' Default API root, replaced only when the settings table contains feenics_base_address.
    ''' </summary>
    Private m_sBaseAdrress As String = "https://keepapi.feenicshosting.com"
    ''' <summary>
    ''' The instance name, user name and password all start empty, and GetStatus refuses to log in
    ''' while any one of them is still empty.
    ''' </summary>
    Private m_sInstanceName As String = ""
    Private m_sUserName As String = ""
    Private m_sPassword As String = ""

    Private m_bOverlyVerboseAPIData As Boolean = False
    Private m_bDownloadPictures As Boolean = True
    ''' <summary>
    ''' Only UpdatePartialTables reads this flag: when it is True, a partial sync also pulls users
    ''' and badges, and when it is False, partial syncs leave people untouched.
    ''' </summary>
    Private m_bPullPeopleInPartialSync As Boolean = False
    Private m_bCreateDoors As Boolean = False
    Private m_bLogPostData As Boolean = False

    ''' <summary>
    ''' Default page size, which feenics_users_per_query can override; the events page size below
    ''' has no settings key in SetSettings.
    ''' </summary>
    Private m_iUsersPerQuery As Integer = 1000
    Private m_iEventsPerQuery As Integer = 500
    Private m_bSoftwareEventsEnabled As Boolean = False
    Private m_iLastActivityID As Integer = 0

    Private m_client As Feenics.Keep.WebApi.Wrapper.Client
    Private m_currentInstance As InstanceInfo
    Private m_folderInfo As FolderInfo
    Private m_MqttListener As FeenicsXpeMqttListener

    ''' <summary>
    ''' Returns one row per non-deleted door with its entry and exit reader ids, names and external
    ''' ids, plus the names of zone_1 and zone_2. Because the joins are left joins, a door whose
    ''' reader is deleted or has no external id still appears, with nulls in that reader's columns.
    ''' GetActivitiesFromDM loads this table once per run to resolve events.
    ''' </summary>
    Private Const sSQLReadersXPE As String = "SELECT r_exit.external_id AS exitReader, r_exit.id AS exitReaderId,r_exit.name AS exitReaderName," & vbCrLf &
        "      r_entry.external_id AS entryReader,r_entry.id AS entryReaderId,r_entry.name AS entryReaderName," & vbCrLf &
        "      d.id AS doorId,d.zone_1_id,d.zone_2_id,(SELECT name FROM zones where id = d.zone_1_id) AS zone_1_name," & vbCrLf &
        "     (SELECT name FROM zones WHERE id = d.zone_2_id) AS zone_2_name FROM doors d" & vbCrLf &
        "     left join readers r_entry on r_entry.id= d.external_entry_reader_id and (r_entry.external_id IS NOT NULL) AND (r_entry.deleted_at IS NULL)" & vbCrLf &
        "     left join readers r_exit on d.external_exit_reader_id = r_exit.id and (r_exit.external_id IS NOT NULL) AND (r_exit.deleted_at IS NULL) WHERE d.deleted_at IS NULL"

#End Region
    Public Overrides Function GetDataManagerType() As DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE
        'Must implement

        'Return the DataManager Type
        Return DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE.FEENICS
    End Function
    ''' <summary>
    ''' Each key overrides its field only when present, so a missing key keeps the current value
    ''' (the default on first call). CType throws when a value cannot be converted to the field's
    ''' type, for example a non-numeric string for feenics_users_per_query, and nothing here catches
    ''' that.
    ''' </summary>
    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As Ralvaria.Utilities.cDb)
        'Must implement
        'SetSettings is called by the driver to set the datamanager's settings
        'before the datamanager is initialized

        MyBase.SetSettings(ht, dbConn)

        If ht.Contains("feenics_base_address") Then
            m_sBaseAdrress = CType(ht("feenics_base_address"), String)
        End If
        If ht.Contains("feenics_instance_name") Then
            m_sInstanceName = CType(ht("feenics_instance_name"), String)
        End If
        If ht.Contains("feenics_user_name") Then
            m_sUserName = CType(ht("feenics_user_name"), String)
        End If
        If ht.Contains("feenics_password") Then
            m_sPassword = CType(ht("feenics_password"), String)
        End If
        If ht.Contains("feenics_verbose_api_data") Then
            m_bOverlyVerboseAPIData = CType(ht("feenics_verbose_api_data"), Boolean)
        End If
        If ht.Contains("feenics_download_pictures") Then
            m_bDownloadPictures = CType(ht("feenics_download_pictures"), Boolean)
        End If
        If ht.Contains("feenics_pull_people_in_partial_sync") Then
            m_bPullPeopleInPartialSync = CType(ht("feenics_pull_people_in_partial_sync"), Boolean)
        End If
        If ht.Contains("feenics_users_per_query") Then
            m_iUsersPerQuery = CType(ht("feenics_users_per_query"), Integer)
        End If
        If ht.Contains("feenics_create_doors") Then
            m_bCreateDoors = CType(ht("feenics_create_doors"), Boolean)
        End If
        If ht.Contains("feenics_log_post_data") Then
            m_bLogPostData = CType(ht("feenics_log_post_data"), Boolean)
        End If

    End Sub

    ''' <summary>
    ''' Shows the setup dialog seeded with the current settings table and database connection, and
    ''' returns whatever DialogResult the form produces.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As DialogResult
        'Must implement

        'This function is where you would build the dialog to chose the settings you want to pass to SetSettings()

        Dim frm As New frmFeenicsDataManager
        Return frm.ShowFeenicseDataSetup(m_htSettings, g_dbConn)

    End Function
    ''' <summary>
    ''' Returns False without contacting the server when any credential is empty, and sErr is left
    ''' unchanged in that case. Otherwise, the login tuple's Item1 is the result and its Item3
    ''' supplies sErr on failure. An exception is logged and yields False, again without setting
    ''' sErr.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean

        Dim bolRet As Boolean = False

        Try
            If (m_sInstanceName = "" Or m_sUserName = "" Or m_sPassword = "") Then
                Return bolRet
            End If

            ' AsyncContext.Run blocks until the async login finishes, running its continuations on
            ' this thread, so the synchronous driver interface can call async API code.
            Dim results = AsyncContext.Run(Function() GetLoginAsync())
            If Not results.Item1 Then
                sErr = results.Item3
            End If
            Return results.Item1

        Catch ex As Exception
            RaiseLoggedEvent("Failed to login to Feenics" & ex.Message, LOG_TYPE.ERROR)
        End Try

        Return bolRet


    End Function
    ''' <summary>
    ''' When occupancy pulling is disabled, this returns True after logging, so a disabled occupancy
    ''' sync counts as success.
    ''' </summary>
    Public Overrides Function UpdateOccupancy(sender As Object) As Boolean
        'Must implement

        Dim bolRet As Boolean = True
        RaiseLoggedEvent("Occupancy Update Begin:  " + Now.ToLongTimeString, LOG_TYPE.INFORMATION)

        If m_bPullOccupancy = True Then
            bolRet = UpdateUsersOccupancy()
            If bolRet = True Then
                RaiseLoggedEvent("Successfully Updated XPE Occupancy: " + Now.ToLongTimeString(), LOG_TYPE.INFORMATION)

            Else
                RaiseLoggedEvent("Failed to Update XPE Occupancy: " + Now.ToLongTimeString(), LOG_TYPE.ERROR)

            End If

        Else
            RaiseLoggedEvent("XPE Occupancy Sync Not Enabled: " + Now.ToLongTimeString(), LOG_TYPE.INFORMATION)

        End If


        RaiseLoggedEvent("Occupancy Update Finish:  " + Now.ToLongTimeString, LOG_TYPE.INFORMATION)


        Return bolRet

    End Function
    ''' <summary>
    ''' Unlike UpdateOccupancy, this returns False when activities are not taken from the data
    ''' manager, because bolRet keeps its initial False.
    ''' </summary>
    Public Overrides Function UpdateActivities(sender As Object) As Boolean
        'Must implement

        Dim bolRet As Boolean = False

        RaiseLoggedEvent("Activity Update Begin:  " + Now.ToLongTimeString, LOG_TYPE.INFORMATION)

        If m_bActivitiesFromDM Then
            bolRet = GetActivitiesFromDM(m_sLastDMActivity)

        End If


        RaiseLoggedEvent("Activity Update Finish:  " + Now.ToLongTimeString, LOG_TYPE.INFORMATION)

        Return bolRet

    End Function

    ''' <summary>
    ''' Loads the user and badge mappings and the door/reader table once, then asks GetEvents for
    ''' page iCounter repeatedly. Each event is mapped, and every non-empty page is raised as its
    ''' own batch. For example, two full pages followed by an empty one call GetEvents with 0, 1 and
    ''' 2, raise two batches, and stop.
    ''' </summary>
    Public Function GetActivitiesFromDM(ByVal sLastUpdate As String) As Boolean

        Dim bolRet As Boolean = True
        Dim db As Common.DbConnection = Nothing
        Dim iCounter As Integer = 0
        Dim bContinue As Boolean = True
        ' The connection is opened before the Try block, so a failure to open reaches the caller
        ' as an exception instead of returning False.
        db = g_dbConn.CreateDbConnection()
        db.Open()
        Try
            Dim htUserMappings = GetTableMappingsIntoHashTable("users", "external_id", False, db)
            Dim htBadgeMappings = GetTableMappingsIntoHashTable("badges", "external_id", False, db)
            Dim dtReaders = g_dbConn.GetDataTableBySQL(sSQLReadersXPE, db)
            While bContinue
                Dim activities As New List(Of BaseData)
                ' The lambda reads iCounter while Run executes synchronously, so each call sees
                ' the current page index.
                Dim events As IEnumerable(Of EventMessageData) = AsyncContext.Run(Function() GetEvents(iCounter))
                ' The page index advances only after a non-empty page, and the first empty page
                ' ends the loop once this iteration finishes.
                If (events.Count > 0) Then
                    iCounter += 1
                Else
                    bContinue = False
                End If
                If Not events Is Nothing Then
                    Dim eventlist = events.ToList()
                    If Not eventlist Is Nothing AndAlso eventlist.Count > 0 Then

                        For Each e In eventlist
                            If Not e Is Nothing Then
                                ' Events that MapActivityData cannot map come back as Nothing and
                                ' are dropped from the batch.
                                Dim a = MapActivityData(e, htUserMappings, htBadgeMappings, dtReaders, db)
                                If (Not a Is Nothing) Then
                                    activities.Add(a)
                                End If
                            End If
                        Next
                        If bolRet AndAlso activities.Count > 0 AndAlso m_bActivitiesFromDM Then
                            RaiseActivitiesAdded(activities)
                            RaiseLoggedEvent("Activities Added", LOG_TYPE.INFORMATION)
                        End If
                        activities.Clear()
                    End If
                End If

            End While

        Catch ex As Exception
            bolRet = False
            RaiseLoggedEvent("Error in Feenics UpdateActivities:" & ex.Message, LOG_TYPE.ERROR)

        Finally
            ' Runs on both success and failure, closing the connection if it is still open and
            ' releasing it.
            If Not db Is Nothing Then
                If db.State <> ConnectionState.Closed Then
                    db.Close()
                End If
                db.Dispose()

                db = Nothing
            End If

        End Try

        Return bolRet

    End Function
    ''' <summary>
    ''' Each step runs only while every earlier step has succeeded, so the first failure skips the
    ''' remaining lists and returns False. Badge types, readers and time zones come before groups,
    ''' because UpdateGroupsAndReaderGroups looks up readers and time zones by external_id. A
    ''' partial sync does not call GetStatus first.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
        'Must implement

        RaiseLoggedEvent("Partial Table Update Begin:  " + Now.ToLongTimeString, LOG_TYPE.INFORMATION)

        Dim bolRet As Boolean = True
        If bolRet Then bolRet = UpdateBadgeTypes()
        If bolRet Then bolRet = UpdateReaders()
        If bolRet Then bolRet = UpdateTimeZonesAndIntervals()
        ' The activities list is local and is not read after the call.
        If m_bPullPeopleInPartialSync Then
            Dim activities As New List(Of BaseData)
            If bolRet Then bolRet = UpdateUsersAndBadges(activities, False, True)
        End If
        If bolRet Then bolRet = UpdateGroupsAndReaderGroups()
        If bolRet Then bolRet = UpdateUserGroups(False)
        If bolRet Then bolRet = UpdateZones()
        If bolRet Then bolRet = UpdateHolidays()


        RaiseLoggedEvent("Partial Table Update Finish:  " + Now.ToLongTimeString, LOG_TYPE.INFORMATION)

        Return bolRet

    End Function

    ''' <summary>
    ''' Identical to the partial chain, except that it logs in first and always includes users and
    ''' badges. A failed GetStatus therefore skips every list.
    ''' </summary>
    Public Overrides Function UpdateTables(sender As Object) As Boolean
        'Must implement
        'UpdateTables is also used to initialize the datamanager
        RaiseLoggedEvent("Full Table Update Begin:  " + Now.ToLongTimeString, LOG_TYPE.INFORMATION)

        Dim activities As New List(Of BaseData)
        Dim sErr As String = ""
        Dim bolRet As Boolean = GetStatus(sErr)

        If bolRet Then bolRet = UpdateBadgeTypes()
        If bolRet Then bolRet = UpdateReaders()
        If bolRet Then bolRet = UpdateTimeZonesAndIntervals()
        If bolRet Then bolRet = UpdateUsersAndBadges(activities, False, True)
        If bolRet Then bolRet = UpdateGroupsAndReaderGroups()
        If bolRet Then bolRet = UpdateUserGroups(False)
        If bolRet Then bolRet = UpdateZones()
        If bolRet Then bolRet = UpdateHolidays()

        RaiseLoggedEvent("Full Table Update Finish:  " + Now.ToLongTimeString, LOG_TYPE.INFORMATION)

        Return bolRet
    End Function
    ''' <summary>
    ''' The login result only seeds bolRet, and every handled list replaces it with its own
    ''' routine's result, while sErr keeps any login error text. GROUPS and GROUPS_READERS both run
    ''' the combined groups routine, and TIMEZONES and TIMEZONE_INTERVALS both run the combined time
    ''' zone routine. USERS and BADGES differ only in the third argument.
    ''' </summary>
    Public Overrides Function UpdateSingleTable(sender As Object, listName As modDataManagerEnums.LISTS, bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean
        'Must implement
        'UpdateSingleTable is called when an asynchronous lists_requested event is received from the API
        Dim activities As New List(Of BaseData)
        Dim bolRet As Boolean = GetStatus(sErr)

        Select Case listName
            Case modDataManagerEnums.LISTS.GROUPS
                bolRet = UpdateGroupsAndReaderGroups()
            Case modDataManagerEnums.LISTS.BADGE_TYPES
                bolRet = UpdateBadgeTypes()
            Case modDataManagerEnums.LISTS.READERS
                bolRet = UpdateReaders()
            Case modDataManagerEnums.LISTS.USERS
                bolRet = UpdateUsersAndBadges(activities, False, False)

            Case modDataManagerEnums.LISTS.BADGES
                bolRet = UpdateUsersAndBadges(activities, False, True)
            Case modDataManagerEnums.LISTS.ZONES
                bolRet = UpdateZones()
            Case modDataManagerEnums.LISTS.GROUPS_READERS
                bolRet = UpdateGroupsAndReaderGroups()
            Case modDataManagerEnums.LISTS.GROUPS_USERS

                bolRet = UpdateUserGroups(False)
            Case modDataManagerEnums.LISTS.TIMEZONES
                bolRet = UpdateTimeZonesAndIntervals()
            Case modDataManagerEnums.LISTS.TIMEZONE_INTERVALS
                bolRet = UpdateTimeZonesAndIntervals()
            Case modDataManagerEnums.LISTS.HOLIDAYS
                bolRet = UpdateHolidays()
            ' For this list, and for the SOFTWARE_EVENTS cases below, nothing is fetched, and the
            ' value returned is the GetStatus result.
            Case modDataManagerEnums.LISTS.DOORS '20200828 Partial update for a door (which requires some reader info)
                'not able to get relevant delta information, so do nothing
            Case modDataManagerEnums.LISTS.SOFTWARE_EVENTS
                'not really selected
            Case modDataManagerEnums.LISTS.SOFTWARE_EVENTS
                'not really used
            Case modDataManagerEnums.LISTS.SOFTWARE_EVENTS
                'no developer app
            Case Else
                ' Any other list fails with a message naming it, for example "Single Table Update
                ' not supported for " followed by the list name.
                bolRet = False
                sErr = String.Concat("Single Table Update not supported for ", [listName].ToString())

        End Select


        Return bolRet
    End Function
#Region "Update Functionality (Public)"

#End Region

#Region "Update Functionality (Private)"
    'These are the private named functions that make up the conceptual groups

    Private Function UpdateUsersOccupancy() As Boolean

        ' Loads the reader, zone and user mappings, fetches every local area, then fetches the
        ' people currently in each area. Each person is mapped to a last-zone record tagged with
        ' the area key. All areas are gathered into one list and raised once at the end.
        RaiseLoggedEvent("FeenicsUpdateUsersOccupancy", LOG_TYPE.DEBUG)

        Dim bolRet As Boolean = True

        Dim htReaders As New Hashtable
        Dim htZones As New Hashtable
        Dim htMappings As New Hashtable

        Dim db As Common.DbConnection = Nothing
        Dim activities As New List(Of BaseData)
        Try
            db = g_dbConn.CreateDbConnection()
            db.Open()

            htReaders = GetTableMappingsIntoHashTable("readers", "external_id", False, db)
            htZones = GetTableMappingsIntoHashTable("zones", "external_id", False, db)
            htMappings = GetTableMappingsIntoHashTable("users", "external_id", False, db)
            Dim localAreas = AsyncContext.Run(Function() GetAllLocalAreas())
            If Not localAreas Is Nothing AndAlso localAreas.Count > 0 Then
                For Each l In localAreas

                    ' The lambda captures the loop variable, but Run completes within this
                    ' iteration, so each fetch uses the current area.
                    Dim users As IEnumerable(Of PersonInfo) = AsyncContext.Run(Function() GetAllPeopleinLocalArea(l))


                    If Not users Is Nothing Then
                        Dim lstUsers = users.ToList()
                        If Not lstUsers Is Nothing AndAlso lstUsers.Count > 0 Then

                            For Each u In lstUsers
                                Dim user = MapUserLastZone(l.Key, u, htReaders, htZones, htMappings, db)
                                If (Not user Is Nothing) Then
                                    activities.Add(user)
                                End If
                            Next

                        End If
                    End If
                Next

                If activities.Count > 0 Then
                    ' One raise covers every area, so if several areas return no mappable people,
                    ' only the areas that do are included.
                    RaiseUsersLastZoneUpdated(activities, False)

                End If
            Else
                ' A missing or empty local-area list counts as a failure: nothing is raised and an
                ' error is logged.
                bolRet = False
                RaiseLoggedEvent("Failed to Update User Occupancy : ", LOG_TYPE.ERROR)
            End If

        Catch ex As Exception
            ' Exceptions here are not logged; the method returns False, and records gathered
            ' before the failure are not raised.
            bolRet = False
        Finally
            If Not db Is Nothing Then
                If db.State <> ConnectionState.Closed Then
                    db.Close()
                End If
                db.Dispose()

                db = Nothing
            End If
        End Try


        Return bolRet


    End Function
    ''' <summary>
    ''' Fetches all access levels and maps each one to a group. Each entry of an access level is
    ''' mapped to a group-reader row, using the reader and time-zone mappings loaded from the local
    ''' database. Success requires that the fetched sequence was not Nothing; a Nothing result
    ''' returns False without logging.
    ''' </summary>
    Private Function UpdateGroupsAndReaderGroups() As Boolean


        RaiseLoggedEvent("FeenicsUpdateGroupsAndReaderGroups", LOG_TYPE.DEBUG)

        Dim groupsList As New List(Of BaseData)
        Dim groupsReadersList As New List(Of BaseData)
        Dim bolSuccess As Boolean = False

        Dim htReaders = New Hashtable
        Dim htTimeZones = New Hashtable

        Dim db As Common.DbConnection = Nothing
        Try
            db = g_dbConn.CreateDbConnection()
            db.Open()

            htReaders = GetTableMappingsIntoHashTable("readers", "external_id", False, db)
            htTimeZones = GetTableMappingsIntoHashTable("timezones", "external_id", False, db)

            Dim accessLevels As IEnumerable(Of AccessLevelInfo) = AsyncContext.Run(Function() GetFeenicsDataAsync(modDataManagerEnums.LISTS.GROUPS, 0, 0, Nothing, Nothing, Nothing, Nothing))

            If (Not accessLevels Is Nothing) Then
                Dim accessLevelsList = accessLevels.ToList()
                If Not accessLevelsList Is Nothing Then
                    bolSuccess = True
                    If accessLevelsList.Count > 0 Then

                        For Each acLevel In accessLevelsList
                            Dim group = MapGroupData(acLevel)
                            If (Not group Is Nothing) Then
                                groupsList.Add(group)
                            End If
                            ' Each entry becomes a group-reader row keyed by the parent access
                            ' level's Key, so one access level with three entries yields one group
                            ' and three rows.
                            Dim accessLevelEntries = acLevel.AccessLevelEntries.ToList()
                            For Each accessLevelEntry In accessLevelEntries
                                Dim groupReader = MapGroupReadersTimeZones(acLevel.Key, accessLevelEntry, htReaders, htTimeZones)

                                If (Not groupReader Is Nothing) Then
                                    group.lstDependencies.Add(New BaseDataDependency("group_id", groupReader, "")) 'populate dependency to support cascade insert
                                    groupsReadersList.Add(groupReader)

                                End If


                            Next
                        Next
                    End If
                Else
                    bolSuccess = False
                    RaiseLoggedEvent("Failed to Update Groups : ", LOG_TYPE.ERROR)

                End If
            End If
        Catch ex As Exception
            bolSuccess = False
            RaiseLoggedEvent("Failed to Update Groups : " + ex.Message, LOG_TYPE.ERROR)
        Finally
            If Not db Is Nothing Then
                If db.State <> ConnectionState.Closed Then
                    db.Close()
                End If
                db.Dispose()

                db = Nothing
            End If
        End Try


        ' Update events fire even after a failure, carrying whatever was mapped before the
        ' failure.
        If groupsList.Count > 0 Then RaiseGroupsUpdated(groupsList)
        If groupsReadersList.Count > 0 Then RaiseGroupsReadersUpdated(groupsReadersList)

        ' Removals are computed only after a successful fetch. Otherwise, a fetch that failed
        ' halfway would make every group missing from the partial list look deleted. For example,
        ' if 40 of 100 groups were mapped before an exception, 40 are raised as updated and none
        ' are removed.
        If bolSuccess Then
            Dim GroupsRemoved As List(Of BaseData) = GetDeletedRecords("groups", groupsList)
            If GroupsRemoved.Count > 0 Then RaiseGroupsRemoved(GroupsRemoved)
        End If
        If bolSuccess Then
            ' Group-reader removals follow the same success gate, and they are compared against
            ' the complete list of entry rows just built.
            Dim GroupsReadersRemoved As List(Of BaseData) = GetDeletedRecords("groups_readers", groupsReadersList)
            If GroupsReadersRemoved.Count > 0 Then RaiseGroupsReadersRemoved(GroupsReadersRemoved)
        End If
        Return bolSuccess
    End Function

    ''' <summary>
    ''' Fetches badge types, maps each one, and raises updates before removals, using falg as the
    ''' success flag. Removals are computed only when a list came back; an exception or a Nothing
    ''' result returns False after raising whatever was mapped.
    ''' </summary>
    Private Function UpdateBadgeTypes() As Boolean
        RaiseLoggedEvent("FeenicsUpdateBadgeTypes", LOG_TYPE.DEBUG)


        Dim badgeTypesList As New List(Of BaseData)
        Dim falg = False
        Try
            Dim badgeTypes As IEnumerable(Of BadgeTypeInfo) = AsyncContext.Run(Function() GetFeenicsDataAsync(modDataManagerEnums.LISTS.BADGE_TYPES, 0, 0, Nothing, Nothing, Nothing, Nothing))

            If (Not badgeTypes Is Nothing) Then
                Dim badgeTypesList2 = badgeTypes.ToList()
                If Not badgeTypesList2 Is Nothing Then
                    If Not badgeTypesList2 Is Nothing Then

                        For Each b In badgeTypesList2
                            Dim badgeType = MapBadgeTypesData(b)
                            If (Not badgeType Is Nothing) Then
                                badgeTypesList.Add(badgeType)
                            End If
                        Next
                    End If

                    ' Success is set whenever the fetch returned a list, including an empty one,
                    ' in which case removals are computed against an empty fetched list.
                    falg = True
                Else
                    RaiseLoggedEvent("Failed to Update Badge Types : ", LOG_TYPE.ERROR)

                End If
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Failed to Update Badge Types : " + ex.Message, LOG_TYPE.ERROR)
        End Try


        If badgeTypesList.Count > 0 Then RaiseBadgeTypesUpdated(badgeTypesList)
        If falg Then
            ' GetDeletedRecords receives the freshly mapped badge types for the badge_types table,
            ' and whatever it returns is raised as removed.
            Dim absTypesremoved As List(Of BaseData) = GetDeletedRecords("badge_types", badgeTypesList)
            If absTypesremoved.Count > 0 Then RaiseBadgeTypesRemoved(absTypesremoved)
        End If
        Return falg
    End Function

#End Region
#Region "Push Functionality"

#End Region

End Class
