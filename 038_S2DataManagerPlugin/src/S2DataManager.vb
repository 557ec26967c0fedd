Imports DataManagerBase
Imports DataManagerBase.modDataManagerEnums
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Networking
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities.modDbFunctions
Imports Ralvaria.Utilities.modGeneral
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Xml
Imports RestSharp

Public Class S2DataManager
    Inherits cBaseDataManager
    ''' <summary>
    ''' Length PrivateKeyGenerator builds a key to, and the exact length ValidatePrivateKey demands.
    ''' </summary>
    Public Const PRIVATE_KEY_LENGTH As Integer = 16
    Private Const sPathGlobalNBAPI As String = "global/goforms/nbapi"
    Private Const sPathEventList As String = "appd/nbapi"
    Private Const sPathEventStream As String = "appdevent/nbapi/event"
    ''' <summary>
    ''' Relative picture folder; in large-picture mode UpdatePictures requests the server address,
    ''' then this path, then the picture path a person's PICTUREURL element carried.
    ''' </summary>
    Private Const sPathGetPicture As String = "upload/pics/"
    Private m_sSequenceFilePath As String = GetAndCreateAppDataPath(True) & "sequence.txt"
    ''' <summary>
    ''' Relative path every XML command is posted to; XmlResponseFromXmlCommand resolves it against
    ''' m_sURL after giving that address a trailing slash.
    ''' </summary>
    Private sPathNBAPI As String = "goforms/nbapi"
    ''' <summary>
    ''' Credentials placed in the Login command by GetLogInXML; the request carrying them is
    ''' replaced by a placeholder in the debug log.
    ''' </summary>
    Private m_UserName As String = ""
    Private m_Password As String = ""
    ''' <summary>
    ''' Server base address from the server_url setting; LogIn, LogOut and XmlResponseFromXmlCommand
    ''' fail with "Empty Server Address" while it is empty, and the first request appends a "/" to
    ''' the field in place.
    ''' </summary>
    Private m_sURL As String = ""
    ''' <summary>
    ''' When True, UpdatePictures downloads each picture file over HTTP from the upload folder; when
    ''' False it asks for it with the GetPicture XML command.
    ''' </summary>
    Private m_bLargePicture As Boolean = False
    ''' <summary>
    ''' When True, the full and partial syncs skip timezones, groups and group readers and fetch
    ''' only readers, doors, users, badges, memberships and pictures.
    ''' </summary>
    Private m_bMusterOnly As Boolean = False
    ''' <summary>
    ''' When True, S2MapBadge appends "_" and the card format to each badge external id, so one
    ''' number under two formats yields two distinct ids.
    ''' </summary>
    Private m_bAddFormatsToBadgeIDs As Boolean = False
    'These two are terms for divsioning the setup. A user partition is for divsioning the users. readers / groups etc are all SYSTEM wide. 
    Private m_lsUserPartitionIDs As New List(Of String)
    ''' <summary>
    ''' Partitions switched through for readers, doors, timezones, group readers, occupancy and card
    ''' formats, while user partitions drive groups, users and memberships. A list is empty when its
    ''' setting is absent or blank, and then each step runs once without switching, except the user
    ''' sync, which still switches to "1".
    ''' </summary>
    Private m_lsSystemPartitionIDs As New List(Of String)
    ''' <summary>
    ''' Card format name to KeyValuePair of facility code text and bit count, filled by
    ''' fillFormatCodes; S2MapBadge reads the Key as the facility code and AddActivity reads the
    ''' Value to pick a Wiegand format.
    ''' </summary>
    Private m_htCardFormats As New Hashtable

    ''' <summary>
    ''' One session id per kind of work; CheckLogin receives the field ByRef and replaces it in
    ''' place when the stored session no longer answers, so each sync keeps reusing its own login.
    ''' </summary>
    Private m_sFullSyncSession As String = ""
    Private m_sPartialSyncSession As String = ""
    Private m_sOccupancySyncSession As String = ""
    Private m_sActivitySyncSession As String = ""
    Private m_sActivitySendSession As String = ""
    Private m_sSingleTableSyncSession As String = ""
    ''' <summary>
    ''' Start time of the last user sync that finished with no partition failing; partial syncs send
    ''' it as OLDESTLASTMOD, and it is saved back to settings under last_sync.
    ''' </summary>
    Private m_dtLastSync As DateTime
    Private m_iLastUserID As Integer = 0
    ''' <summary>
    ''' Partition id string to the last access log id read there; LoopableUpdateOccupancy starts
    ''' after it, and the table is saved as "id:log;id:log" under last_log_per_partition.
    ''' </summary>
    Private m_htLastLogPerPartition As New Hashtable
    ''' <summary>
    ''' Map from XML element name to a target: either a user property name, or text containing
    ''' "(UDF" from which ParseUDFText takes a custom field number; read by S2MapUser.
    ''' </summary>
    Private customUserFields As Hashtable = Nothing
    ''' <summary>
    ''' When True, AddActivity reports an activity by posting a Wiegand code to the reader's Freedom
    ''' board instead of sending an InsertActivity command.
    ''' </summary>
    Private m_bUseFreedomMode As Boolean = False
    ''' <summary>
    ''' Timeout handed to the Freedom HTTP helpers; -1 is passed straight through to HttpGet and
    ''' HttpPost.
    ''' </summary>
    Public m_iPostWiegandTimeout As Integer = -1


#Region "Enums"
    Public Enum FreedomResult
        APPROVED = 2
        DENIED = 3
    End Enum
    ''' <summary>
    ''' Result codes PostWiegand returns and SendWiegand branches on; TIMEOUT_ERROR is also returned
    ''' when no random value could be fetched, and ENCRYPTION_ERROR when encryption gives an empty
    ''' string.
    ''' </summary>
    Public Enum FreedomResponse
        SUCCESS = 0
        FAILURE = -1
        GENERAL_ERROR = 1
        TIMEOUT_ERROR = 2
        ENCRYPTION_ERROR = 3
    End Enum
    ''' <summary>
    ''' Deny reasons; AddActivity sends the member name itself, e.g. "EXPIRED", as the DETAILS
    ''' parameter of InsertActivity.
    ''' </summary>
    Public Enum ACCESS_DENIED_DETAILS
        DISABLED
        EXPIRED
        LOCATION
        PIN
        TIME
        UNKNOWN
    End Enum
#End Region

#Region "DataManagerBase Overrides"
    Public Overrides Function GetDataManagerType() As DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE
        Return DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE.S2
    End Function

    Public Overrides Function GetSettings() As Hashtable
        Return m_htSettings
    End Function

    ''' <summary>
    ''' Runs a full login, version check and logout through TestConnect on a throwaway session, so
    ''' the stored sync sessions are not touched; the version string is discarded and the error text
    ''' is appended on a new line even when it is empty.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Dim bStatus As Boolean = False
        Dim sVer As String = ""
        Dim sErrInternal As String = ""
        bStatus = TestConnect(sVer, sErrInternal)
        sErr &= vbNewLine & sErrInternal
        Return bStatus
    End Function

    ''' <summary>
    ''' Applies settings on top of the base class; keys that are absent keep their previous values,
    ''' except the last-log table, both partition lists and the card formats, which are cleared
    ''' first and rebuilt only from what is present.
    ''' </summary>
    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As cDb)
        MyBase.SetSettings(ht, dbConn)
        If ht.ContainsKey("server_url") Then
            m_sURL = ht("server_url")
        End If
        If ht.ContainsKey("username") Then
            m_UserName = ht("username")
        End If
        If ht.ContainsKey("password") Then
            m_Password = ht("password")
        End If
        If ht.ContainsKey("last_sync") Then
            m_dtLastSync = ht("last_sync")
        End If
        m_htLastLogPerPartition.Clear()
        If ht.ContainsKey("last_log_per_partition") Then
            Dim logPerPartition As String = NullToString(ht("last_log_per_partition"), "")
            If Not String.IsNullOrEmpty(logPerPartition) Then
                ' Format is "partition:lastLog" pairs joined by ";", e.g. "1:500;3:42" gives
                ' {"1":500, "3":42}. Each entry needs a colon or the (1) index throws, and a
                ' repeated partition id makes Hashtable.Add throw.
                Dim sSplit() As String = logPerPartition.Split(";")
                For Each sStr As String In sSplit
                    Dim sPartID As String = sStr.Split(":")(0)
                    ' NullToInteger is given 1 as its fallback for a log id that cannot be read.
                    Dim sLastLog As Integer = NullToInteger(sStr.Split(":")(1), 1)
                    m_htLastLogPerPartition.Add(sPartID, sLastLog)
                Next
            End If

        ElseIf ht.ContainsKey("last_log_id") Then 'Legacy support
            ' The older single-value setting is filed under partition "1", with 0 as the fallback
            ' value.
            m_htLastLogPerPartition.Add("1", NullToInteger(ht("last_log_id"), 0))
        End If
        If ht.ContainsKey("large_picture") Then
            m_bLargePicture = ht("large_picture")
        End If
        If ht.ContainsKey("muster_only") Then
            m_bMusterOnly = ht("muster_only")
        End If
        If ht.ContainsKey("add_formats_to_badge_ids") Then
            m_bAddFormatsToBadgeIDs = ht("add_formats_to_badge_ids")
        End If
        m_lsUserPartitionIDs.Clear()
        If ht.ContainsKey("partitions") Then
            Dim sPartitions As String = ht("partitions")
            If sPartitions.Length > 0 Then
                ' Comma-separated ids, e.g. "1,4" gives "1" and "4"; the strings go to
                ' SwitchPartition as they stand, so spaces after commas are kept.
                m_lsUserPartitionIDs.AddRange(sPartitions.Split(","))
            End If
        End If
        m_lsSystemPartitionIDs.Clear()
        If ht.ContainsKey("partitions_system") Then
            Dim sPartitions As String = ht("partitions_system")
            If sPartitions.Length > 0 Then
                m_lsSystemPartitionIDs.AddRange(sPartitions.Split(","))
            End If
        End If
        If ht.ContainsKey("card_formats") Then
            Dim sFormats As String = ht("card_formats")
            ' fillFormatCodes clears the table before parsing, so both branches leave no formats
            ' from earlier settings.
            fillFormatCodes(sFormats)
        Else
            m_htCardFormats.Clear()
        End If

        ' The custom field map is taken from m_htSettings only when the passed table's
        ' CustomFields entry is a Hashtable; otherwise the previous map stays.
        If m_htSettings.Contains("CustomFields") Then
            If TypeOf ht.Item("CustomFields") Is Hashtable Then
                customUserFields = m_htSettings.Item("CustomFields")
            End If
        End If
        If ht.ContainsKey("use_freedom_mode") Then
            m_bUseFreedomMode = ht("use_freedom_mode")
        End If

    End Sub

    Public Overrides Sub StartWatchingTables()

    End Sub

    Public Overrides Sub StopWatchingTables()

    End Sub

    ''' <summary>
    ''' Opens the setup form on the live settings table and the global database connection and
    ''' returns its dialog result.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As DialogResult
        Dim frm As New frmS2DataManager()
        Return frm.ShowS2DataSetup(m_htSettings, g_dbConn)
    End Function

    ''' <summary>
    ''' Always returns True; a failed login is only logged, and nothing is pulled unless the base
    ''' pull-occupancy flag is set.
    ''' </summary>
    Public Overrides Function UpdateOccupancy(sender As Object) As Boolean
        RaiseLoggedEvent("Occupancy Update Begin: " & Now.ToLongTimeString, Logging.LOG_TYPE.ACTIONS)
        Dim sErr As String = ""
        If CheckLogin(m_sOccupancySyncSession, sErr) Then
            ' Occupancy and activity pulls share UpdateOccupancyFromS2 and the per-partition log
            ' pointer but use separate sessions; the Boolean selects last-zone records or
            ' activities.
            If m_bPullOccupancy Then
                UpdateOccupancyFromS2(m_sOccupancySyncSession, False)
            End If
        Else
            RaiseLoggedEvent("Failed to log in: " & sErr, LOG_TYPE.ERROR)
        End If
        RaiseLoggedEvent("Occupancy Update Finish: " & Now.ToLongTimeString, Logging.LOG_TYPE.ACTIONS)
        Return True
    End Function

    ''' <summary>
    ''' Same flow as UpdateOccupancy on the activity session, gated by the base activities flag and
    ''' raising activities instead of last-zone updates.
    ''' </summary>
    Public Overrides Function UpdateActivities(sender As Object) As Boolean
        RaiseLoggedEvent("Activity Update Begin: " & Now.ToLongTimeString, Logging.LOG_TYPE.ACTIONS)
        Dim sErr As String = ""
        If CheckLogin(m_sActivitySyncSession, sErr) Then
            If m_bActivitiesFromDM Then
                UpdateOccupancyFromS2(m_sActivitySyncSession, True)
            End If
        Else
            RaiseLoggedEvent("Failed to log in: " & sErr, LOG_TYPE.ERROR)
        End If
        RaiseLoggedEvent("Activity Update Finish: " & Now.ToLongTimeString, Logging.LOG_TYPE.ACTIONS)
        Return True
    End Function

    ''' <summary>
    ''' Partial variant of UpdateTables: each step runs only while the previous ones succeeded, and
    ''' the users and pictures steps get bPartial True so only persons changed since m_dtLastSync
    ''' are fetched.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
        Dim sErr As String = ""
        Dim bStatus As Boolean = True

        RaiseLoggedEvent("Partial Table Update Begin: " & Now.ToLongTimeString, Logging.LOG_TYPE.ACTIONS)

        bStatus = CheckLogin(m_sPartialSyncSession, sErr)
        ' Readers and doors come first even in muster-only mode, because the group reader and
        ' activity steps look up local reader ids from the readers table.
        If bStatus Then bStatus = UpdateReadersAndDoors(m_sPartialSyncSession)
        If Not m_bMusterOnly Then
            If bStatus Then bStatus = UpdateTimeZones(m_sPartialSyncSession)
            If bStatus Then bStatus = UpdateGroups(m_sPartialSyncSession)
            If bStatus Then bStatus = UpdateGroupsReaders(m_sPartialSyncSession)
        End If

        ' Filled by the user step with partition id to a list of (picture path, person id) items
        ' and read by UpdatePictures, so pictures are fetched only for persons returned in this
        ' run.
        Dim htExternalUserByPartition As New Hashtable
        If bStatus Then bStatus = UpdateUsersBadgesUserGroups(m_sPartialSyncSession, htExternalUserByPartition, True)
        If bStatus Then bStatus = UpdatePictures(m_sPartialSyncSession, htExternalUserByPartition, True)
        RaiseLoggedEvent("Partial Table Update Finish: " & Now.ToLongTimeString, Logging.LOG_TYPE.ACTIONS)
        Return bStatus
    End Function

    ''' <summary>
    ''' Full variant: same order as UpdatePartialTables, but all persons are fetched, so users and
    ''' badges missing from the server can be removed.
    ''' </summary>
    Public Overrides Function UpdateTables(sender As Object) As Boolean
        Dim sErr As String = ""
        Dim bStatus As Boolean = True
        RaiseLoggedEvent("Full Table Update Begin: " & Now.ToLongTimeString, Logging.LOG_TYPE.ACTIONS)
        bStatus = CheckLogin(m_sFullSyncSession, sErr)
        If bStatus Then bStatus = UpdateReadersAndDoors(m_sFullSyncSession)
        If Not m_bMusterOnly Then
            If bStatus Then bStatus = UpdateTimeZones(m_sFullSyncSession)
            If bStatus Then bStatus = UpdateGroups(m_sFullSyncSession)
            If bStatus Then bStatus = UpdateGroupsReaders(m_sFullSyncSession)
        End If

        Dim htExternalUserByPartition As New Hashtable
        If bStatus Then bStatus = UpdateUsersBadgesUserGroups(m_sFullSyncSession, htExternalUserByPartition)
        If bStatus Then bStatus = UpdatePictures(m_sFullSyncSession, htExternalUserByPartition)
        RaiseLoggedEvent("Full Table Update Finish: " & Now.ToLongTimeString, Logging.LOG_TYPE.ACTIONS)

        Return bStatus
    End Function

    ''' <summary>
    ''' Re-syncs one area on its own session; related lists share a step, e.g. READERS also
    ''' refreshes doors. oPreviousSyncData hands the person list from a USERS run to a later
    ''' PICTURES run.
    ''' </summary>
    Public Overrides Function UpdateSingleTable(sender As Object, listName As LISTS, bPartial As Boolean,
                                                ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean
        Dim dbConn As DbConnection = Nothing
        Dim success As Boolean = True
        success = CheckLogin(m_sSingleTableSyncSession, sErr)
        Try

            ' An empty session after CheckLogin means no step runs and success keeps the login
            ' result.
            If success AndAlso Not String.IsNullOrEmpty(m_sSingleTableSyncSession) Then
                Select Case listName
                    ' Users, badges and memberships come from one person download, so asking for
                    ' any of them runs all three.
                    Case LISTS.USERS, LISTS.BADGES, LISTS.GROUPS_USERS
                        Dim htExternalUserByPartition As New Hashtable
                        success = UpdateUsersBadgesUserGroups(m_sSingleTableSyncSession, htExternalUserByPartition, bPartial)
                        oPreviousSyncData = htExternalUserByPartition
                    Case LISTS.READERS, LISTS.DOORS
                        success = UpdateReadersAndDoors(m_sSingleTableSyncSession)
                    Case LISTS.GROUPS
                        success = UpdateGroups(m_sSingleTableSyncSession)
                    Case LISTS.GROUPS_READERS
                        If success Then success = UpdateGroupsReaders(m_sSingleTableSyncSession)
                    Case LISTS.PICTURES
                        'This syncs the pictures for newly added users just in case they add them and muster immediately
                        Dim htExternalUserByPartition As Hashtable
                        ' Without a list from an earlier USERS run, the person list is rebuilt
                        ' from the users table: external_data holds the picture path S2MapUser
                        ' stored, external_data_2 the partition and external_id the prefixed
                        ' person id.
                        If oPreviousSyncData IsNot Nothing Then
                            htExternalUserByPartition = oPreviousSyncData
                        Else
                            htExternalUserByPartition = New Hashtable
                            Dim sSql As String = "SELECT external_data as pic, external_id as id, external_data_2 as partition FROM 
                                    users WHERE external_id IS NOT NULL AND deleted_at IS NULL
                                    AND external_data IS NOT NULL AND external_id LIKE '" & GetExternalIDPrefix() & "%'"
                            Dim dtUsers As DataTable = g_dbConn.GetDataTableBySQL(sSql, Nothing, Nothing, "")
                            If dtUsers IsNot Nothing AndAlso dtUsers.Rows.Count > 0 Then
                                For Each r As DataRow In dtUsers.Rows
                                    Dim sPartitionId As String = NullToString(r("partition"), "")
                                    ' Rows with no partition are grouped under "1", the partition
                                    ' the user step uses when none are configured.
                                    If String.IsNullOrEmpty(sPartitionId) Then
                                        sPartitionId = "1"
                                    End If
                                    If htExternalUserByPartition.ContainsKey(sPartitionId) Then
                                        Dim lUsers As List(Of ItemWithID) = htExternalUserByPartition.Item(sPartitionId)
                                        ' Same (picture path, person id without prefix) shape that
                                        ' LoopableUpdateUsers builds, so UpdatePictures handles
                                        ' both sources alike.
                                        lUsers.Add(New ItemWithID(CType(r("pic"), String), RemoveDMPrefix(r("id"))))
                                        htExternalUserByPartition.Item(sPartitionId) = lUsers
                                    Else
                                        Dim lUsers As New List(Of ItemWithID)
                                        lUsers.Add(New ItemWithID(CType(r("pic"), String), RemoveDMPrefix(r("id"))))
                                        htExternalUserByPartition.Item(sPartitionId) = lUsers
                                    End If
                                Next
                            End If
                        End If
                        success = UpdatePictures(m_sSingleTableSyncSession, htExternalUserByPartition, bPartial)
                    ' Timezones and their intervals come from one pass, so either list name runs
                    ' it.
                    Case LISTS.TIMEZONES, LISTS.TIMEZONE_INTERVALS
                        success = UpdateTimeZones(m_sSingleTableSyncSession)
                End Select
            End If

        Catch ex As Exception
            ' Any exception becomes a False result with its message in sErr.
            sErr = ex.Message
            RaiseLoggedEvent("Error in UpdateSingleTable:" & GetExceptionText(ex), Logging.LOG_TYPE.ERROR)
            success = False
        Finally
            If dbConn IsNot Nothing Then
                If dbConn.State = ConnectionState.Open Then
                    dbConn.Close()
                End If
                dbConn.Dispose()
                dbConn = Nothing
            End If
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Collects doors and their readers from every system partition into two lists, raises readers
    ''' then doors once at the end, and removes local ones only when no partition failed.
    ''' </summary>
    Private Function UpdateReadersAndDoors(sSession As String) As Boolean
        Dim lReadersToCreate As New List(Of BaseData)
        Dim lReadersToDelete As New List(Of BaseData)
        Dim lDoorsToCreate As New List(Of BaseData)
        Dim lDoorsToDelete As New List(Of BaseData)
        Dim bFailure As Boolean = False
        Dim bSuccess As Boolean = True
        Dim sErr As String = ""
        Dim dbConn As DbConnection = Nothing
        Try
            dbConn = g_dbConn.CreateDbConnection(sErr)
            dbConn.Open()
            If m_lsSystemPartitionIDs.Count > 0 Then
                For Each sPartition As String In m_lsSystemPartitionIDs
                    ' A partition that cannot be switched to sets bFailure but the loop goes on,
                    ' so the other partitions are still read and raised.
                    If SwitchPartition(sSession, sPartition) Then
                        bSuccess = LoopableUpdateDoorsAndReaders(sSession, sErr, dbConn, lReadersToCreate, lDoorsToCreate, sPartition)
                        If Not bSuccess Then
                            RaiseLoggedEvent("Failed to get Readers and Doors from partition: " & sPartition, Logging.LOG_TYPE.ERROR)
                            bFailure = True
                        End If
                    Else
                        bFailure = True
                    End If
                Next
            Else
                ' With no system partitions the door records get 1 as their partition, which
                ' AddActivity later reads back from the door's external_data.
                bSuccess = LoopableUpdateDoorsAndReaders(sSession, sErr, dbConn, lReadersToCreate, lDoorsToCreate, 1)
            End If

            If lReadersToCreate.Count > 0 Then
                ' Readers are raised before doors, matching the dependency links that
                ' LoopableUpdateDoorsAndReaders puts on each reader toward its door.
                RaiseReadersUpdated(lReadersToCreate)
            End If
            If lDoorsToCreate.Count > 0 Then
                RaiseDoorsUpdated(lDoorsToCreate)
            End If

            ' Removal compares the local table with everything collected; after a failed partition
            ' the list would lack that partition's records, so removal is skipped.
            If bSuccess And Not bFailure Then
                lReadersToDelete = GetDeletedRecords("readers", lReadersToCreate, True)
                If lReadersToDelete.Count > 0 Then
                    RaiseReadersRemoved(lReadersToDelete)
                End If
                lDoorsToDelete = GetDeletedRecords("doors", lDoorsToCreate, True)
                If lDoorsToDelete.Count > 0 Then
                    RaiseDoorsRemoved(lDoorsToDelete)
                End If
            End If
        Catch ex As Exception
            RaiseLoggedEvent(String.Format("Failed to update readers and doors: {0}", GetExceptionText(ex)), LOG_TYPE.ERROR)
            bSuccess = False
        Finally
            If dbConn IsNot Nothing Then
                If dbConn.State <> ConnectionState.Closed Then
                    dbConn.Close()
                End If
                dbConn = Nothing
            End If
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Access levels and access level groups are read per user partition, not per system partition,
    ''' into one list; here removals are raised before updates.
    ''' </summary>
    Private Function UpdateGroups(sSession As String) As Boolean
        Dim lGroupsToCreate As New List(Of BaseData)
        Dim lGroupsToDelete As New List(Of BaseData)
        Dim bFailure As Boolean = False
        Dim bSuccess As Boolean = True
        Dim sErr As String = ""
        Try
            If m_lsUserPartitionIDs.Count > 0 Then
                For Each sPartition As String In m_lsUserPartitionIDs
                    ' bSuccess is overwritten for each partition, so bFailure is the flag that
                    ' remembers any earlier failure.
                    bSuccess = SwitchPartition(sSession, sPartition)
                    If bSuccess Then
                        bSuccess = LoopableUpdateGroups(sSession, sErr, lGroupsToCreate, sPartition)
                        If Not bSuccess Then
                            RaiseLoggedEvent("Failed to get Readers and Doors from partition: " & sPartition, Logging.LOG_TYPE.ERROR)
                            bFailure = True
                        End If
                    Else
                        bFailure = True
                    End If
                Next
            Else
                ' With no partitions the access level group records carry an empty partition, and
                ' UpdateAccessLevelGroupsReaders then applies no partition filter.
                bSuccess = LoopableUpdateGroups(sSession, sErr, lGroupsToCreate)
            End If

            If bSuccess And Not bFailure Then
                lGroupsToDelete = GetDeletedRecords("groups", lGroupsToCreate, True)
                If lGroupsToDelete.Count > 0 Then
                    RaiseGroupsRemoved(lGroupsToDelete)
                End If
            End If
            If lGroupsToCreate.Count > 0 Then
                RaiseGroupsUpdated(lGroupsToCreate)
            End If
        Catch ex As Exception
            RaiseLoggedEvent(String.Format("Failed to update groups: {0}", GetExceptionText(ex)), LOG_TYPE.ERROR)
            bSuccess = False
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Reads timezones and intervals per system partition; LoopableUpdateTimezones raises the
    ''' updates itself, so this method only decides removals, after its connection is closed.
    ''' </summary>
    Private Function UpdateTimeZones(sSession As String) As Boolean
        Dim bSuccess As Boolean = True
        Dim bFailure As Boolean = False
        Dim lNewTimeZones As New List(Of BaseData)
        Dim lOldTimeZones As New List(Of BaseData)
        Dim lNewTimeZoneIntervals As New List(Of BaseData)
        Dim lOldTimeZoneIntervals As New List(Of BaseData)

        Dim dbConn As DbConnection = Nothing
        Dim sErr As String = ""
        Try
            dbConn = g_dbConn.CreateDbConnection
            dbConn.Open()
            If m_lsSystemPartitionIDs.Count > 0 Then
                For Each sPartition As String In m_lsSystemPartitionIDs
                    bSuccess = SwitchPartition(sSession, sPartition)
                    If bSuccess Then
                        ' Both lists grow across partitions, so removal compares against the union
                        ' of all partitions read.
                        bSuccess = LoopableUpdateTimezones(sSession, sErr, dbConn, lNewTimeZones, lNewTimeZoneIntervals)
                        If Not bSuccess Then
                            RaiseLoggedEvent("Failed to get Timezones from partition: " & sPartition, Logging.LOG_TYPE.ERROR)
                            bFailure = True
                        End If
                    Else
                        bFailure = True
                    End If
                Next
            Else
                bSuccess = LoopableUpdateTimezones(sSession, sErr, dbConn, lNewTimeZones, lNewTimeZoneIntervals)
            End If

        Catch ex As Exception
            RaiseLoggedEvent(String.Format("Failed to update Timezones: {0}", GetExceptionText(ex)), LOG_TYPE.ERROR)
            bSuccess = False
        Finally
            If dbConn IsNot Nothing Then
                If dbConn.State <> ConnectionState.Closed Then
                    dbConn.Close()
                End If
                dbConn.Dispose()
                dbConn = Nothing
            End If
        End Try

        If bSuccess And Not bFailure Then
            ' Intervals are removed before the timezones that their timezone_id points at.
            lOldTimeZoneIntervals = GetDeletedRecords("timezone_intervals", lNewTimeZoneIntervals, True)
            If lOldTimeZoneIntervals.Count > 0 Then
                RaiseTimezoneIntervalsRemoved(lOldTimeZoneIntervals)
            End If
            lOldTimeZones = GetDeletedRecords("timezones", lNewTimeZones, True)
            If lOldTimeZones.Count > 0 Then
                RaiseTimezonesRemoved(lOldTimeZones)
            End If
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Builds group-to-reader links in three stages: readers listed directly on access levels,
    ''' readers of reader groups named on access levels, and access level groups expanded into the
    ''' links of their member levels. All links are raised even after a partition failed; removals
    ''' follow only when none did.
    ''' </summary>
    Private Function UpdateGroupsReaders(sSession As String) As Boolean
        Dim bSuccess As Boolean = True
        Dim bFailure As Boolean = False
        Dim lAllGroupsReaders As New List(Of BaseData)
        Dim lOldGroupsReaders As New List(Of BaseData)
        Dim dbConn As DbConnection = Nothing
        Dim sErr As String = ""
        Try
            dbConn = g_dbConn.CreateDbConnection(sErr)
            dbConn.Open()

            ' htTimezones maps external ids without prefix to local ids and holds both time spec
            ' group keys and "TS_" single spec keys; htReaders maps reader keys to local ids.
            Dim htTimezones As Hashtable = getHashFromTable("timezones", dbConn, sErr)
            Dim htReaders As Hashtable = getHashFromTable("readers", dbConn, sErr)
            ' Local group id to level key without prefix; stage three uses it to find which level
            ' each link belongs to.
            Dim htGroupsAll As New Hashtable
            Dim htGroupsReaders As New Hashtable
            Dim sSql As String = "SELECT id, external_id, external_data, external_data_2 FROM groups WHERE external_id IS NOT NULL "
            Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSql, dbConn, Nothing, sErr)
            Dim dr As DataRow
            If dt IsNot Nothing Then
                For Each dr In dt.Rows
                    htGroupsAll.Item(CInt(dr("id"))) = RemoveDMPrefix(dr("external_id"))
                    ' Stage one reads only groups rows whose external_data lists readers.
                    If NullToString(dr("external_data"), "").Contains("READER") Then
                        ' Keyed by access level key; the level's row lists all its readers.
                        htGroupsReaders.Item(RemoveDMPrefix(dr("external_id"))) = dr
                    End If
                Next
            End If
            For Each kv As DictionaryEntry In htGroupsReaders
                Dim r As DataRow = kv.Value
                If r("external_data").contains("READER:") Then
                    ' One link per reader of the level, with the time spec group at the same place in external_data_2.
                    Dim aTimeSpecs() As String = NullToString(r("external_data_2"), "").Split(","c)
                    Dim aReaders() As String = r("external_data").replace("READER:", "").Split(","c)
                    For i As Integer = 0 To aReaders.Length - 1
                        Dim sGroups As String = aReaders(i)
                        ' A reader key missing from htReaders yields Nothing, which becomes 0 as
                        ' an Integer.
                        Dim iReader As Integer = htReaders(sGroups)
                        ' The timezone lookup tries the time spec group key first and then the
                        ' single spec key with "TS_", e.g. "9" then "TS_9", giving -1 when neither
                        ' exists. aTimeSpecs needs an entry for every reader, or the index throws
                        ' and the Catch ends the method.
                        Dim iTimezone As Integer = NullToInteger(htTimezones(aTimeSpecs(i)), -1)
                        Dim iReaderTimeZone As Integer = NullToInteger(htTimezones("TS_" & aTimeSpecs(i)), -1)
                        If iTimezone < 0 Then
                            iTimezone = iReaderTimeZone
                        End If
                        Dim gr As New GroupReaderData
                        gr.group_id = r("id")
                        gr.reader_id = iReader
                        gr.timezone_id = iTimezone
                        gr.external_data = kv.Key.ToString
                        ' The external id joins group id, level key and reader key, e.g. group 5,
                        ' level 22 and reader 11 give "5_READER:22_11".
                        gr.external_id = gr.group_id & "_READER:" & kv.Key & "_" & sGroups
                        lAllGroupsReaders.Add(gr)
                    Next
                End If
            Next
            ' Stage two: reader groups, mapped against the groups rows that reference them.
            If m_lsSystemPartitionIDs.Count > 0 Then
                For Each sPartitionId As String In m_lsSystemPartitionIDs
                    bSuccess = SwitchPartition(sSession, sPartitionId)
                    If bSuccess Then
                        bSuccess = GetAccessLevelReaders(sSession, dbConn, sErr, lAllGroupsReaders, htReaders, htTimezones)
                        If Not bSuccess Then
                            RaiseLoggedEvent("Failed to get data from partition: " & sPartitionId, Logging.LOG_TYPE.ERROR)
                            bFailure = True
                        End If
                    Else
                        bFailure = True
                    End If
                Next
            Else
                bSuccess = GetAccessLevelReaders(sSession, dbConn, sErr, lAllGroupsReaders, htReaders, htTimezones)
            End If

            ' Stage three reads the pairs from stages one and two, so both must finish first. It
            ' stops at the first failing partition, and bSuccess stays False; a partition it cannot
            ' switch to sets bFailure. Either way no removals follow.
            If m_lsSystemPartitionIDs.Count > 0 Then
                For Each sPartitionId As String In m_lsSystemPartitionIDs
                    bSuccess = SwitchPartition(sSession, sPartitionId)
                    If bSuccess Then
                        ' lAllGroupsReaders is both read and extended; the callee builds its
                        ' lookup from the list before appending, so links it adds are not expanded
                        ' again within that call.
                        bSuccess = UpdateAccessLevelGroupsReaders(sSession, sErr, dbConn, lAllGroupsReaders, htTimezones, htReaders, htGroupsAll, htGroupsReaders, sPartitionId)
                        If Not bSuccess Then
                            Exit For
                        End If
                    Else
                        bFailure = True
                    End If
                Next
            Else
                ' An empty partition id turns off the partition filter on the groups query.
                bSuccess = UpdateAccessLevelGroupsReaders(sSession, sErr, dbConn, lAllGroupsReaders, htTimezones, htReaders, htGroupsAll, htGroupsReaders, "")
            End If

        Catch ex As Exception
            RaiseLoggedEvent(String.Format("Failed to update groups_readers: {0}", GetExceptionText(ex)), LOG_TYPE.ERROR)
            bSuccess = False
        Finally
            If dbConn IsNot Nothing Then
                If dbConn.State <> ConnectionState.Closed Then
                    dbConn.Close()
                End If
                dbConn.Dispose()
                dbConn = Nothing
            End If
        End Try
        ' Updates are raised after the connection is closed and even when a partition failed; only
        ' removal depends on full success.
        If lAllGroupsReaders.Count > 0 Then
            RaiseGroupsReadersUpdated(lAllGroupsReaders)
        End If
        If bSuccess And Not bFailure Then
            lOldGroupsReaders = GetDeletedRecords("groups_readers", lAllGroupsReaders, True)
            If lOldGroupsReaders.Count > 0 Then
                RaiseGroupsReadersRemoved(lOldGroupsReaders)
            End If
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Downloads persons, badges and access level memberships for each user partition, fills
    ''' htExternalUserByPartition for the picture step, and decides removals. Users and badges are
    ''' removed only on full runs; memberships are removed in both modes.
    ''' </summary>
    Private Function UpdateUsersBadgesUserGroups(ByVal sSession As String, ByRef htExternalUserByPartition As Hashtable, Optional bPartial As Boolean = False) As Boolean
        Dim bSuccess As Boolean = True
        Dim sErr As String = ""
        Dim bFailure As Boolean = False
        Dim lUsersToCreate As New List(Of BaseData)
        Dim lUsersToDelete As New List(Of BaseData)
        Dim lBadgesToCreate As New List(Of BaseData)
        Dim lBadgesToDelete As New List(Of BaseData)
        Dim lGroupUsersToCreate As New List(Of BaseData)
        Dim lGroupUsersToDelete As New List(Of BaseData)
        Dim dbConn As DbConnection = Nothing
        RaiseLoggedEvent("Beginning Users Sync", Logging.LOG_TYPE.ACTIONS)
        ' Captured before any download, so a person changed while this run is in progress is newer
        ' than the saved time and is fetched again by the next partial sync.
        Dim dtTimeStamp As DateTime = DateTime.Now
        Try
            If m_lsUserPartitionIDs.Count > 0 Then
                For Each sPartition As String In m_lsUserPartitionIDs
                    ' A partition that cannot be switched to is skipped and marks the run failed,
                    ' which blocks removals and the last_sync update.
                    Dim bPartitionSwitched As Boolean = SwitchPartition(sSession, sPartition)
                    If bPartitionSwitched Then
                        Dim lUsersInThisPartition As New List(Of ItemWithID)
                        bSuccess = LoopableUpdateUsers(sSession, bPartial, sErr, dbConn, lUsersToCreate, lBadgesToCreate, lGroupUsersToCreate, lUsersInThisPartition, sPartition)
                        If lUsersInThisPartition IsNot Nothing AndAlso lUsersInThisPartition.Count > 0 Then
                            ' Only partitions that returned persons get an entry; UpdatePictures
                            ' walks this table.
                            htExternalUserByPartition(sPartition) = lUsersInThisPartition
                        End If
                        If Not bSuccess Then
                            RaiseLoggedEvent("Failed to get data from partition: " & sPartition, Logging.LOG_TYPE.ERROR)
                            bFailure = True
                        End If
                    Else
                        bFailure = True
                    End If
                Next
            Else
                ' Without configured partitions the session is still switched to "1", that result
                ' is ignored, and users are tagged with partition "1".
                Dim partitionID As String = "1"
                Dim bPartitionSwitched As Boolean = SwitchPartition(sSession, partitionID)
                Dim lUsersInThisPartition As New List(Of ItemWithID)
                bSuccess = LoopableUpdateUsers(sSession, bPartial, sErr, dbConn, lUsersToCreate, lBadgesToCreate, lGroupUsersToCreate, lUsersInThisPartition, partitionID)
                If lUsersInThisPartition IsNot Nothing AndAlso lUsersInThisPartition.Count > 0 Then
                    htExternalUserByPartition.Item(partitionID) = lUsersInThisPartition
                End If
            End If
            ' last_sync advances only when every partition succeeded, for partial runs too;
            ' otherwise the next partial sync reuses the older time and fetches the same changes
            ' again.
            If m_dtLastSync < dtTimeStamp Then
                'This assumes we got ALL of the users.
                If bSuccess And Not bFailure Then
                    m_dtLastSync = dtTimeStamp
                    m_htSettings("last_sync") = m_dtLastSync
                    RaiseTableStateChangedFromDataManager("last_sync", m_dtLastSync)
                End If

            End If
            ' Full runs compare against every person and badge seen. Partial runs saw only changed
            ' persons, so user and badge removal is skipped and memberships are compared only for
            ' the persons in this batch, matched through external_data.
            If Not bFailure Then
                If Not bPartial And bSuccess Then
                    lUsersToDelete = GetDeletedRecords("users", lUsersToCreate, True)
                    If lUsersToDelete.Count > 0 Then
                        RaiseUsersRemoved(lUsersToDelete)
                    End If
                End If
                If Not bPartial And bSuccess Then
                    lBadgesToDelete = GetDeletedRecords("badges", lBadgesToCreate, True)
                    If lBadgesToDelete.Count > 0 Then
                        RaiseBadgesRemoved(lBadgesToDelete)
                    End If
                End If
                If bSuccess Then
                    If Not bPartial Then
                        lGroupUsersToDelete = GetDeletedRecords("groups_users", lGroupUsersToCreate, True)
                    Else
                        lGroupUsersToDelete = GetChildDeletedRecords("groups_users", lUsersToCreate, lGroupUsersToCreate, "external_data", True, True)
                    End If
                    If lGroupUsersToDelete.Count > 0 Then
                        RaiseGroupsUsersRemoved(lGroupUsersToDelete)
                    End If
                End If
            End If
        Catch ex As Exception
            RaiseLoggedEvent(String.Format("Failed to update Users, Badges, and User Groups: {0}", GetExceptionText(ex)), LOG_TYPE.ERROR)
            bSuccess = False
        Finally
            If dbConn IsNot Nothing Then
                If dbConn.State <> ConnectionState.Closed Then
                    dbConn.Close()
                End If
                dbConn.Dispose()
                dbConn = Nothing
            End If
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Fetches pictures for the persons listed per partition, switching to each partition first,
    ''' and raises them in batches. The returned value is bSuccess as left by the last partition
    ''' handled, or False after an exception.
    ''' </summary>
    Private Function UpdatePictures(sSession As String, htExternalUsersByPartition As Hashtable, Optional bPartial As Boolean = False) As Boolean
        Dim lPictures As New List(Of BaseData)
        Dim bSuccess As Boolean = True
        Dim sErr As String = ""
        ' Session id suffix handed to HttpGet for large-picture downloads.
        Dim sSessionIdString As String = ".sessionId=" & sSession
        RaiseLoggedEvent("Beginning Pictures Sync.  This may take some time.", Logging.LOG_TYPE.ACTIONS)
        Try
            Dim iCount As Integer = 0
            If htExternalUsersByPartition IsNot Nothing Then
                For Each kv As DictionaryEntry In htExternalUsersByPartition
                    Dim sPartitionId As String = CType(kv.Key, String)
                    Dim lUsers As List(Of ItemWithID) = kv.Value
                    If lUsers IsNot Nothing AndAlso lUsers.Count > 0 Then
                        bSuccess = SwitchPartition(sSession, sPartitionId)
                        If bSuccess Then
                            For Each i As ItemWithID In lUsers
                                If i IsNot Nothing Then
                                    ' Progress is logged every 100 users; iCount runs across
                                    ' partitions while the denominator is the current partition's
                                    ' count.
                                    If iCount Mod 100 = 0 Then
                                        RaiseLoggedEvent(String.Format("Downloaded Pictures for {0}/{1} Users", iCount, lUsers.Count), Logging.LOG_TYPE.VERBOSE)
                                    End If
                                    iCount += 1
                                    ' An empty picture path means the person has no picture and
                                    ' nothing is requested.
                                    If String.IsNullOrEmpty(i.Name) Then
                                        RaiseLoggedEvent("S2 User ID " & i.ID & " has no picture", Logging.LOG_TYPE.VERBOSE)
                                    Else
                                        If m_bLargePicture Then
                                            If String.IsNullOrEmpty(m_sURL) Then
                                                sErr = "Empty Server Address"
                                            Else
                                                If Not m_sURL.EndsWith("/") Then
                                                    m_sURL &= "/"
                                                End If
                                                Dim bd As BaseData = Nothing
                                                ' At most two attempts: an empty body is retried
                                                ' once, a body containing "error" in any case ends
                                                ' the attempts, and anything else is decoded as
                                                ' base64 by S2MapPicture.
                                                For iTry As Integer = 0 To 1
                                                    Dim picData As String = modHTTPFunctions.HttpGet(m_sURL & sPathGetPicture & i.Name, -1, "", "", sSessionIdString)
                                                    If String.IsNullOrEmpty(picData) Then
                                                        If iTry = 0 Then
                                                            RaiseLoggedEvent("Returned Empty Image for S2 ID: " & i.ID & vbNewLine & "Image path: " & i.Name & vbNewLine & "Trying again... ", Logging.LOG_TYPE.ERROR)
                                                            Continue For
                                                        Else
                                                            RaiseLoggedEvent("Returned Empty Image on second try for S2 ID: " & i.ID & vbNewLine & "Image path: " & i.Name & vbNewLine & "Skipping image.", Logging.LOG_TYPE.ERROR)
                                                            Exit For
                                                        End If
                                                    ElseIf picData.ToLower.Contains("error") Then
                                                        RaiseLoggedEvent("Error Retrieving Image for S2 ID: " & i.ID & vbNewLine & "Image path: " & i.Name & vbNewLine & "Error: " & picData, Logging.LOG_TYPE.ERROR)
                                                        Exit For
                                                    Else
                                                        ' This S2MapPicture overload returns Nothing for a
                                                        ' body that is not valid base64, so that person is
                                                        ' simply skipped.
                                                        bd = S2MapPicture(picData, i.ID)
                                                        Exit For
                                                    End If
                                                Next
                                                If bd IsNot Nothing Then
                                                    lPictures.Add(bd)
                                                End If
                                            End If

                                        Else
                                            ' Small-picture mode sends one GetPicture command per
                                            ' person; each PICTURE element in the reply holds
                                            ' base64 data.
                                            Dim xmlPictureRequest As XmlDocument = GetPictureXML(sSession, i.ID)
                                            Dim xmlResponse As XmlDocument = XmlResponseFromXmlCommand(sPathNBAPI, xmlPictureRequest, sErr)
                                            If xmlResponse Is Nothing Then
                                                bSuccess = False
                                            End If
                                            If bSuccess AndAlso ErrorCheckAndGetSession(xmlResponse, sErr) <> "" Then
                                                Dim lPicturesNodes As XmlNodeList = xmlResponse.GetElementsByTagName("PICTURE")
                                                If lPicturesNodes IsNot Nothing Then
                                                    For Each pic As XmlElement In lPicturesNodes
                                                        ' This overload does not catch bad base64, so an
                                                        ' undecodable picture throws into the method's Catch
                                                        ' and ends the whole picture sync with False.
                                                        Dim dPic As PictureData = S2MapPicture(pic, i.ID)
                                                        If dPic IsNot Nothing Then
                                                            lPictures.Add(dPic)
                                                        End If
                                                    Next
                                                End If
                                            Else
                                                bSuccess = False
                                                RaiseLoggedEvent("Error Retrieving Users: " & sErr, Logging.LOG_TYPE.ERROR)
                                            End If
                                        End If

                                        ' Pictures are raised every 100 collected, e.g. after the
                                        ' 100th and the 200th, and the list is cleared; the
                                        ' remainder goes out after the partition's loop.
                                        If lPictures.Count > 0 AndAlso lPictures.Count Mod 100 = 0 Then
                                            RaisePicturesUpdated(lPictures)
                                            lPictures.Clear()
                                        End If
                                    End If
                                End If
                            Next
                            If lPictures.Count > 0 Then
                                RaisePicturesUpdated(lPictures)
                                lPictures.Clear()
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            RaiseLoggedEvent(String.Format("Failed to update pictures: {0}", GetExceptionText(ex)), LOG_TYPE.ERROR)
            bSuccess = False
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Reads the access history of each system partition from its stored log id onward, moves the
    ''' pointer forward when newer logs were seen, saves the pointer table, and raises everything
    ''' collected once, as activities or as last-zone updates.
    ''' </summary>
    Private Sub UpdateOccupancyFromS2(sSession As String, bActivities As Boolean)
        Dim lData As New List(Of BaseData)
        Dim dbConn As DbConnection = Nothing
        Dim sErr As String = ""
        RaiseLoggedEvent("Beginning Occupancy Sync.  This may take some time.", Logging.LOG_TYPE.ACTIONS)
        Dim bSuccess As Boolean = False
        Try
            If m_lsSystemPartitionIDs.Count > 0 Then
                For Each sPartitionId As String In m_lsSystemPartitionIDs
                    ' A partition missing from the table starts at log id 0.
                    Dim iLastLogThisPartition As Integer = 0
                    Dim iInitialLogThisPartition As Integer = 0
                    If SwitchPartition(sSession, sPartitionId) Then
                        If m_htLastLogPerPartition.ContainsKey(sPartitionId) Then
                            iLastLogThisPartition = m_htLastLogPerPartition(sPartitionId)
                            iInitialLogThisPartition = iLastLogThisPartition
                        End If
                        ' iLastLogThisPartition is ByRef and is set by the mappers to the LOGID of
                        ' the last ACCESS row they read.
                        If Not LoopableUpdateOccupancy(sSession, sErr, dbConn, iLastLogThisPartition, lData, bActivities) Then
                            RaiseLoggedEvent("Failed to get Occupancy information from partition: " & sPartitionId, Logging.LOG_TYPE.ERROR)
                        Else
                            ' The pointer only moves forward, e.g. a start of 500 and a last row
                            ' of 620 store 620; with no new rows it stays 500 and nothing is saved
                            ' for that partition.
                            If iLastLogThisPartition > 0 AndAlso iLastLogThisPartition > iInitialLogThisPartition Then
                                m_htLastLogPerPartition(sPartitionId) = iLastLogThisPartition
                                bSuccess = True
                            End If
                        End If
                    End If
                Next
            Else
                Dim iLastLogThisPartition As Integer = 0
                Dim iInitialLogThisPartition = 0
                If m_htLastLogPerPartition.ContainsKey("1") Then
                    iLastLogThisPartition = m_htLastLogPerPartition("1")
                    iInitialLogThisPartition = iLastLogThisPartition
                End If
                If Not LoopableUpdateOccupancy(sSession, sErr, dbConn, iLastLogThisPartition, lData, bActivities) Then
                    RaiseLoggedEvent("Failed to get Occupancy information", Logging.LOG_TYPE.ERROR)
                Else
                    If iLastLogThisPartition > 0 AndAlso iLastLogThisPartition > iInitialLogThisPartition Then
                        m_htLastLogPerPartition("1") = iLastLogThisPartition
                        bSuccess = True
                    End If
                End If
            End If

            ' The pointer table is persisted only when some partition advanced, in the same
            ' "id:log;id:log" form SetSettings parses.
            If bSuccess Then
                RaiseTableStateChangedFromDataManager("last_log_per_partition", GetStringFromHash(m_htLastLogPerPartition))
            End If

            ' Records from all partitions are raised together in one call.
            If lData.Count > 0 Then
                If bActivities Then
                    RaiseActivitiesAdded(lData)
                Else
                    RaiseUsersLastZoneUpdated(lData, False)
                End If
            End If
        Catch ex As Exception
            RaiseLoggedEvent(String.Format("Failed to update Occupancy: {0}", GetExceptionText(ex)), LOG_TYPE.ERROR)
        End Try
    End Sub

    ''' <summary>
    ''' Joins each entry as key:value followed by ";" and trims the trailing separators, e.g.
    ''' {"1":620,"3":42} gives "1:620;3:42" in Hashtable order; an empty table gives an empty
    ''' string.
    ''' </summary>
    Private Function GetStringFromHash(ht) As String
        Dim sRet As String = ""
        For Each kv As DictionaryEntry In ht
            sRet &= kv.Key & ":" & kv.Value & ";"
        Next
        sRet = sRet.Trim(";")
        Return sRet
    End Function

#End Region

#Region "S2 Syncs"
    ''' <summary>
    ''' Downloads every page of persons for the current partition before mapping any, raises users,
    ''' then in partial mode raises persons deleted since m_dtLastSync, and finally maps badges and
    ''' memberships from the same pages. The ByRef lists receive external ids and records for the
    ''' caller's removal checks.
    ''' </summary>
    Private Function LoopableUpdateUsers(ByVal sSession As String, ByVal bPartial As Boolean, ByRef sErr As String, ByVal conn As DbConnection,
                                         ByRef lUserRet As List(Of BaseData),
                                         ByRef lBadgeRet As List(Of BaseData),
                                         ByRef lGroupUserRet As List(Of BaseData),
                                         ByRef liwiExternalUser As List(Of ItemWithID), sPartitionID As String) As Boolean
        Dim lRet As New List(Of BaseData)
        Dim lUsersDeleted As New List(Of BaseData)
        Dim lBadgesCreated As New List(Of BaseData)
        Dim lGroupUsersCreated As New List(Of BaseData)
        Dim iCount As Integer = 0
        Dim bSuccess As Boolean = True
        Dim lXMLPartialUserDocs As New List(Of XmlDocument)
        Dim iNextKey As Integer = 0
        Dim iTotalCount As Integer = 0
        ' Paging starts with key 0, which the builders send without STARTFROMKEY; each reply's
        ' NEXTKEY becomes the next start, and a reply without one ends the loop.
        While iNextKey > -1
            Dim xmlCommand As XmlDocument = Nothing
            If bPartial Then
                xmlCommand = GetPartialUserPartitionSpecific(sSession, m_dtLastSync, iNextKey)
            Else
                xmlCommand = GetUserPartitionSpecific(sSession, iNextKey)
            End If
            Dim xmlResponse As XmlDocument = XmlResponseFromXmlCommand(sPathNBAPI, xmlCommand, sErr)
            If xmlResponse Is Nothing Then
                bSuccess = False
            End If
            If bSuccess AndAlso ErrorCheckAndGetSession(xmlResponse, sErr) <> "" Then
                Dim nlNextKey As XmlNodeList = xmlResponse.GetElementsByTagName("NEXTKEY")
                If nlNextKey IsNot Nothing AndAlso nlNextKey.Count > 0 Then
                    Integer.TryParse(nlNextKey(0).InnerText, iNextKey)
                Else
                    iNextKey = -1
                End If
                ' Progress count: while pages remain it is the NEXTKEY value, and the last page
                ' adds its PERSON count, e.g. NEXTKEY 100 and then a final page of 37 log 137.
                If iNextKey = -1 Then
                    Dim nlUsersDownloaded As XmlNodeList = xmlResponse.GetElementsByTagName("PERSON")
                    If nlUsersDownloaded IsNot Nothing Then
                        iTotalCount += nlUsersDownloaded.Count
                    Else
                        iTotalCount = 0
                    End If
                Else
                    iTotalCount = iNextKey
                End If
                RaiseLoggedEvent(String.Format("Downloaded {0} users", iTotalCount), Logging.LOG_TYPE.VERBOSE)
                lXMLPartialUserDocs.Add(xmlResponse)
            Else
                bSuccess = False
                RaiseLoggedEvent("Error Retrieving Users: " & sErr, Logging.LOG_TYPE.ERROR)
                ' A failed page returns before anything is raised, so a partition yields all of
                ' its persons or none.
                Return False
            End If
        End While
        For Each xmlResponse As XmlDocument In lXMLPartialUserDocs
            Dim lUsers As XmlNodeList = xmlResponse.GetElementsByTagName("PERSON")
            If lUsers IsNot Nothing Then
                For Each person As XmlElement In lUsers
                    ' Persons without PERSONID are logged and skipped here and again in the badge
                    ' pass, so they produce no user, badge or membership.
                    If person("PERSONID") Is Nothing Then
                        Dim personFirst As String = person("FIRSTNAME").InnerText
                        Dim personLast As String = person("LASTNAME").InnerText
                        Dim msg As String = String.Format("Person-{0} {1} does not have an ID. S2 should be configured to require person IDs and/or Auto Generate them. ", personFirst, personLast)
                        RaiseLoggedEvent(msg, Logging.LOG_TYPE.ERROR)
                        Continue For
                    End If
                    ' Each mapped person adds a (picture path, person id) item for the picture
                    ' step.
                    If liwiExternalUser IsNot Nothing Then
                        Dim itemWithId = New ItemWithID(person("PICTUREURL").InnerText, person("PERSONID").InnerText)
                        liwiExternalUser.Add(itemWithId)
                    End If
                    Dim user As UserData = S2MapUser(person, sPartitionID)
                    If user IsNot Nothing Then
                        lRet.Add(user)
                        ' Only the external id is kept for the caller's list, which
                        ' GetDeletedRecords compares with the local users.
                        Dim bdRet As New BaseData
                        bdRet.external_id = user.external_id
                        lUserRet.Add(bdRet)
                    End If
                Next
            End If
        Next
        If lRet.Count > 0 Then
            RaiseUsersUpdated(lRet, Nothing)
        End If

        ' Partial runs also page through persons deleted since m_dtLastSync in this partition and
        ' raise them as removals right away.
        If bPartial Then
            'Get deleted users from this batch not all users before querying db for deleted users. inefficent but prevent the need to create a new list of user status tuples. 
            Dim lXMLUserDocDeletedUsers As New List(Of XmlDocument)
            iNextKey = 0
            While iNextKey > -1
                Dim xmlCommand As XmlDocument = Nothing
                xmlCommand = GetPartialDeletedUsersPartitionSpecific(sSession, m_dtLastSync, iNextKey)
                Dim xmlResponse As XmlDocument = XmlResponseFromXmlCommand(sPathNBAPI, xmlCommand, sErr)
                If xmlResponse Is Nothing Then
                    bSuccess = False
                End If
                If bSuccess AndAlso ErrorCheckAndGetSession(xmlResponse, sErr) <> "" Then
                    Dim nlNextKey As XmlNodeList = xmlResponse.GetElementsByTagName("NEXTKEY")
                    If nlNextKey IsNot Nothing AndAlso nlNextKey.Count > 0 Then
                        Integer.TryParse(nlNextKey(0).InnerText, iNextKey)
                    Else
                        iNextKey = -1
                    End If
                    If iNextKey = -1 Then
                        Dim nlUsersDownloaded As XmlNodeList = xmlResponse.GetElementsByTagName("PERSON")
                        If nlUsersDownloaded IsNot Nothing Then
                            iTotalCount += nlUsersDownloaded.Count
                        Else
                            iTotalCount = 0
                        End If
                    Else
                        iTotalCount = iNextKey
                    End If
                    RaiseLoggedEvent(String.Format("Downloaded {0} users", iTotalCount), Logging.LOG_TYPE.VERBOSE)
                    lXMLUserDocDeletedUsers.Add(xmlResponse)
                Else
                    bSuccess = False
                    RaiseLoggedEvent("Error Retrieving Users: " & sErr, Logging.LOG_TYPE.ERROR)
                    Return False
                End If
            End While
            For Each xmlResponse As XmlDocument In lXMLUserDocDeletedUsers
                Dim lUsers As XmlNodeList = xmlResponse.GetElementsByTagName("PERSON")
                If lUsers IsNot Nothing Then
                    For Each person As XmlElement In lUsers
                        Dim user As UserData = S2MapUser(person, sPartitionID)
                        If user IsNot Nothing Then
                            lUsersDeleted.Add(user)
                        End If
                    Next
                End If
            Next
            If lUsersDeleted.Count > 0 Then
                RaiseUsersRemoved(lUsersDeleted)
            End If
        End If


        RaiseLoggedEvent("Beginning Badges and Access Level Sync", Logging.LOG_TYPE.ACTIONS)

        ' The badge and membership mappers look up local user ids by external id, so they run only
        ' after users are raised, on a connection opened here.
        conn = g_dbConn.CreateDbConnection
        conn.Open()
        ' No downloaded pages means no badges or memberships are mapped.
        If lXMLPartialUserDocs.Count > 0 Then
            ' Groups are keyed by name, because a person's ACCESSLEVEL text is the level's name.
            Dim htGroups As Hashtable = getHashFromTable("groups", conn, sErr, "name")
            For Each xmlResponse As XmlDocument In lXMLPartialUserDocs
                Dim lUsers As XmlNodeList = xmlResponse.GetElementsByTagName("PERSON")
                If lUsers IsNot Nothing Then
                    For Each xmlPerson As XmlElement In lUsers
                        If xmlPerson("PERSONID") IsNot Nothing Then
                            iCount += 1
                            Dim sPersonID As String = xmlPerson("PERSONID").InnerText
                            Dim sPin As String = ""
                            If xmlPerson("PIN") IsNot Nothing Then
                                sPin = xmlPerson("PIN").InnerText
                                ' The PIN arrives as hex with "\x" markers, e.g. "\x31\x32"
                                ' becomes "3132", which the helpers turn into bytes and then into
                                ' text; a blank PIN stays as read.
                                sPin = sPin.Replace("\x", "")
                                If Not String.IsNullOrWhiteSpace(sPin) Then
                                    sPin = ByteArrayToString(HexStringToByteArray(sPin))
                                End If
                            End If
                            Dim xmlBadges As XmlNodeList = xmlPerson.GetElementsByTagName("ACCESSCARD")
                            If xmlBadges IsNot Nothing AndAlso xmlBadges.Count > 0 Then
                                For Each xmlBadge As XmlElement In xmlBadges
                                    ' Every card of the person receives the same PIN.
                                    Dim badge As BadgeData = S2MapBadge(xmlBadge, sPersonID, sPin, conn)
                                    If badge IsNot Nothing Then
                                        lBadgesCreated.Add(badge)
                                        Dim bdRet As New BaseData
                                        bdRet.external_id = badge.external_id
                                        lBadgeRet.Add(bdRet)
                                    End If
                                Next
                            End If
                            Dim xmlGroups As XmlNodeList = xmlPerson.GetElementsByTagName("ACCESSLEVEL")
                            If xmlGroups IsNot Nothing AndAlso xmlGroups.Count > 0 Then
                                For Each xmlGroupLevel As XmlElement In xmlGroups
                                    If xmlGroupLevel.InnerText <> "" Then
                                        Dim gu As GroupUserData = S2MapGroupUsers(xmlGroupLevel, sPersonID, conn, htGroups)
                                        If gu IsNot Nothing Then
                                            lGroupUsersCreated.Add(gu)
                                            ' Membership records go unchanged to both lists; the
                                            ' caller's list is what removal compares by external
                                            ' id and external_data.
                                            lGroupUserRet.Add(gu)
                                        End If
                                    End If
                                Next
                            End If
                            If (iCount Mod 100 = 0) Then
                                ' Progress uses the number of mapped users as its denominator.
                                RaiseLoggedEvent(String.Format("Downloaded badges and access levels for {0}/{1} Users", iCount, lRet.Count), Logging.LOG_TYPE.VERBOSE)
                            End If
                        End If
                    Next
                End If
            Next
        End If
        If lBadgesCreated.Count > 0 Then
            RaiseBadgesUpdated(lBadgesCreated)
        End If

        If lGroupUsersCreated.Count > 0 Then
            RaiseGroupsUsersUpdated(lGroupUsersCreated)
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Pages through portals; each PORTAL with a positive PORTALKEY becomes a door tagged with the
    ''' partition, and each of its READER children becomes a reader whose external_data is that
    ''' portal key.
    ''' </summary>
    Private Function LoopableUpdateDoorsAndReaders(sSession As String, ByRef sErr As String, conn As DbConnection, ByRef lReaders As List(Of BaseData), ByRef lDoors As List(Of BaseData), sPartitionID As String) As Boolean
        Dim bSuccess As Boolean = True
        Dim iNextKey As Integer = 0
        While iNextKey > -1
            Dim xmlCommand As XmlDocument = GetPortalXML(sSession, iNextKey)
            Dim xmlResponse As XmlDocument = XmlResponseFromXmlCommand(sPathNBAPI, xmlCommand, sErr)
            If xmlResponse Is Nothing Then
                bSuccess = False
            End If
            If bSuccess AndAlso ErrorCheckAndGetSession(xmlResponse, sErr) <> "" Then
                Dim xmlDoors As XmlNodeList = xmlResponse.GetElementsByTagName("PORTAL")
                If xmlDoors IsNot Nothing AndAlso xmlDoors.Count > 0 Then
                    For Each xmlDoor As XmlElement In xmlDoors
                        Dim iPortalKey As Integer = -1
                        ' A portal without a PORTALKEY element throws, and an unparsable key
                        ' leaves 0, which skips the portal.
                        Integer.TryParse(xmlDoor("PORTALKEY").InnerText, iPortalKey)
                        If iPortalKey > 0 Then
                            ' The door's reader ids are looked up in the readers table as it
                            ' stands before this pass's readers are raised; each reader then hands
                            ' its id to the door once it is stored.
                            Dim d As BaseData = S2MapDoor(xmlDoor, conn, sPartitionID)
                            Dim xmlReaders As XmlNodeList = xmlDoor.GetElementsByTagName("READER")
                            If xmlReaders IsNot Nothing Then
                                For Each xmlElExtRdr As Object In xmlReaders
                                    Dim r As BaseData = S2MapReader(xmlElExtRdr, iPortalKey)
                                    If r IsNot Nothing Then
                                        lReaders.Add(r)
                                        ' PORTALORDER "1" marks the entry reader and any other
                                        ' value the exit reader, the same rule S2MapDoor applies.
                                        r.lstDependencies.Add(New BaseDataDependency(If(xmlElExtRdr("PORTALORDER").InnerText = "1", "external_entry_reader_id", "external_exit_reader_id"), d))
                                    End If
                                Next
                            End If
                            If d IsNot Nothing Then
                                lDoors.Add(d)
                            End If
                        End If
                    Next
                End If
                ' NEXTKEY is read after the page is mapped; the loop ends when a reply carries
                ' none.
                Dim nlNextKey As XmlNodeList = xmlResponse.GetElementsByTagName("NEXTKEY")
                If nlNextKey IsNot Nothing AndAlso nlNextKey.Count > 0 Then
                    Integer.TryParse(nlNextKey(0).InnerText, iNextKey)
                Else
                    iNextKey = -1
                End If
            Else
                bSuccess = False
                RaiseLoggedEvent("Error Retrieving Readers: " & sErr, Logging.LOG_TYPE.ERROR)
                Return False
            End If
        End While
        Return bSuccess
    End Function

    ''' <summary>
    ''' Pages through access level keys, fetches each level's details separately, and maps each
    ''' DETAILS row into a groups record; after all pages it appends the access level groups through
    ''' GenericGetData.
    ''' </summary>
    Private Function LoopableUpdateGroups(sSession As String, ByRef sErr As String, ByRef lGroups As List(Of BaseData), Optional sPartitionID As String = "") As Boolean
        Dim bSuccess As Boolean = True
        Dim iNextKey As Integer = 0
        While iNextKey > -1
            Dim xmlCommand As XmlDocument = GetAccessLevelsXML(sSession, iNextKey)
            ' A missing command is still passed on; XmlResponseFromXmlCommand returns Nothing for
            ' it, which fails this page.
            If xmlCommand Is Nothing Then
                sErr = "Failed to create xmlCommand"
                bSuccess = False
            End If
            Dim xmlResponse As XmlDocument = XmlResponseFromXmlCommand(sPathNBAPI, xmlCommand, sErr)
            If xmlResponse Is Nothing Then
                bSuccess = False
            Else
                RaiseLoggedEvent("Received Response from XML Group Command", Logging.LOG_TYPE.DATABASE)
            End If

            If bSuccess AndAlso ErrorCheckAndGetSession(xmlResponse, sErr) <> "" Then
                RaiseLoggedEvent("Group Response has no Errors", Logging.LOG_TYPE.DATABASE)
                Dim xmlGroups As XmlNodeList = xmlResponse.GetElementsByTagName("ACCESSLEVEL")
                If xmlGroups IsNot Nothing AndAlso xmlGroups.Count > 0 Then
                    RaiseLoggedEvent("Group response Node list count: " & CType(xmlGroups.Count, String), Logging.LOG_TYPE.DATABASE)
                    For Each xmlElGroup As XmlElement In xmlGroups
                        Dim iALG As Integer = -1
                        ' The level key is the element's text; keys that do not parse or are not
                        ' positive are skipped.
                        Integer.TryParse(xmlElGroup.InnerText, iALG)
                        If iALG > 0 Then
                            Dim xmlALG As XmlDocument = GetAccessLevelXML(sSession, iALG)
                            Dim xmlALGResponse As XmlDocument = XmlResponseFromXmlCommand(sPathNBAPI, xmlALG, sErr)
                            If xmlALGResponse Is Nothing Then
                                ' A failed level does not stop the current page, but bSuccess
                                ' stays False, so the next page check returns False and the access
                                ' level groups are not fetched.
                                bSuccess = False
                            End If
                            If bSuccess AndAlso ErrorCheckAndGetSession(xmlALGResponse, sErr) <> "" Then
                                RaiseLoggedEvent("Individual Group Get success" & CType(xmlGroups.Count, String), Logging.LOG_TYPE.DATABASE)
                                Dim xmlDetails As XmlNodeList = xmlALGResponse.GetElementsByTagName("DETAILS")
                                If xmlDetails IsNot Nothing AndAlso xmlDetails.Count > 0 Then
                                    RaiseLoggedEvent("Individual Group Node List Count: " & CType(xmlDetails.Count, String), Logging.LOG_TYPE.DATABASE)
                                    ' Each DETAILS row maps to a record with the level key as external_id. The level's
                                    ' readers share one record (one groups row): "READER:11,12", their time spec groups
                                    ' "7,9" in external_data_2.
                                    Dim gReaders As GroupData = Nothing
                                    ' gReaders starts empty for each level, so reader rows are
                                    ' merged within one level only, while each reader group row
                                    ' stays its own record.
                                    For Each xmlEl As XmlElement In xmlDetails
                                        Dim lGroupsTemp As List(Of BaseData) = S2MapGroup(xmlEl, iALG)
                                        For Each g As GroupData In lGroupsTemp
                                            If gReaders IsNot Nothing AndAlso g.external_data.StartsWith("READER:") Then
                                                gReaders.external_data &= "," & g.external_data.Substring(7)
                                                gReaders.external_data_2 &= "," & g.external_data_2
                                            Else
                                                If g.external_data.StartsWith("READER:") Then gReaders = g
                                                lGroups.Add(g)
                                            End If
                                        Next
                                    Next
                                End If
                            Else
                                bSuccess = False
                                RaiseLoggedEvent("Error Retrieving AccessLevels: " & sErr, Logging.LOG_TYPE.ERROR)
                            End If
                        End If
                    Next
                End If
                Dim nlNextKey As XmlNodeList = xmlResponse.GetElementsByTagName("NEXTKEY")
                If nlNextKey IsNot Nothing AndAlso nlNextKey.Count > 0 Then
                    RaiseLoggedEvent("Hit Next Key", Logging.LOG_TYPE.DATABASE)
                    Integer.TryParse(nlNextKey(0).InnerText, iNextKey)
                Else
                    iNextKey = -1
                End If
            Else
                bSuccess = False
                RaiseLoggedEvent("Error Retrieving Groups: " & sErr, Logging.LOG_TYPE.ERROR)
                Return False
            End If
        End While

        If bSuccess Then
            ' Access level group records join the same list, so UpdateGroups compares them with
            ' the local groups in one removal pass.
            bSuccess = GenericGetData(sSession, "ACCESSLEVELGROUP", AddressOf GetAccessLevelGroupsXML, "groups", AddressOf S2MapAccessLevelGroup, Nothing, Nothing, sErr, lGroups, sPartitionID)
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Builds timezones in two forms: one per time spec group, listing its spec keys in
    ''' external_data, and one "TS_" timezone per single time spec with its own interval. Group
    ''' timezones get an interval per member spec, e.g. group 7 with specs 3 and 4 gets intervals
    ''' "3_7" and "4_7". Both lists are raised here and copied into the caller's lists.
    ''' </summary>
    Private Function LoopableUpdateTimezones(sSession As String, ByRef sErr As String, conn As DbConnection, ByRef lAllTimezones As List(Of BaseData), ByRef lAllTimezoneIntervals As List(Of BaseData)) As Boolean
        Dim bSuccess As Boolean = True
        Dim lAllTZs As New List(Of BaseData)
        Dim lAllTZIs As New List(Of BaseData)

        Dim iNextKey As Integer = 0
        While iNextKey > -1
            Dim xmlTimeGroupCommand As XmlDocument = GetTimeGroupSpecXML(sSession, iNextKey)
            Dim xmlTimeGroupResponse As XmlDocument = XmlResponseFromXmlCommand(sPathNBAPI, xmlTimeGroupCommand, sErr)
            If xmlTimeGroupResponse Is Nothing Then
                bSuccess = False
            End If
            If bSuccess AndAlso ErrorCheckAndGetSession(xmlTimeGroupResponse, sErr) <> "" Then
                Dim xmlTimeGroupSpecs As XmlNodeList = xmlTimeGroupResponse.GetElementsByTagName("TIMESPECGROUP")
                If xmlTimeGroupSpecs IsNot Nothing AndAlso xmlTimeGroupSpecs.Count > 0 Then
                    For Each xmlTZ As XmlElement In xmlTimeGroupSpecs
                        Dim lST As List(Of BaseData) = Nothing
                        lST = S2MapTimeZone(xmlTZ)
                        If lST IsNot Nothing Then
                            lAllTZs.AddRange(lST)
                        End If
                    Next
                End If
                Dim nlNextKey As XmlNodeList = xmlTimeGroupResponse.GetElementsByTagName("NEXTKEY")
                If nlNextKey IsNot Nothing AndAlso nlNextKey.Count > 0 Then
                    Integer.TryParse(nlNextKey(0).InnerText, iNextKey)
                Else
                    iNextKey = -1
                End If
            Else
                bSuccess = False
                RaiseLoggedEvent("Error Retrieving TimeSpecs: " & sErr, Logging.LOG_TYPE.ERROR)
                Return False
            End If
        End While

        iNextKey = 0
        ' Spec pages are kept whole because they are walked twice: once for single-spec timezones
        ' and once for group intervals.
        Dim lAllTimeSpecs As New List(Of XmlDocument)
        While iNextKey > -1
            Dim xmlTimeSpecCommand As XmlDocument = GetTimeSpecXML(sSession, iNextKey)
            Dim xmlTimeSpecResponse As XmlDocument = XmlResponseFromXmlCommand(sPathNBAPI, xmlTimeSpecCommand, sErr)
            If xmlTimeSpecResponse Is Nothing Then
                bSuccess = False
            End If
            If bSuccess AndAlso ErrorCheckAndGetSession(xmlTimeSpecResponse, sErr) <> "" Then
                lAllTimeSpecs.Add(xmlTimeSpecResponse)
                Dim nlNextKey As XmlNodeList = xmlTimeSpecResponse.GetElementsByTagName("NEXTKEY")
                If nlNextKey IsNot Nothing AndAlso nlNextKey.Count > 0 Then
                    Integer.TryParse(nlNextKey(0).InnerText, iNextKey)
                Else
                    iNextKey = -1
                End If
            Else
                bSuccess = False
                RaiseLoggedEvent("Error Retrieving TimeSpecs: " & sErr, Logging.LOG_TYPE.ERROR)
                Return False
            End If
        End While

        For Each xdc As XmlDocument In lAllTimeSpecs
            Dim lTimeSpecs As XmlNodeList = xdc.GetElementsByTagName("TIMESPEC")
            If lTimeSpecs IsNot Nothing AndAlso lTimeSpecs.Count > 0 Then
                For Each ts As XmlElement In lTimeSpecs
                    Dim tzi As New TimezoneIntervalData
                    ' tzi comes back filled and is already a dependency of the returned "TS_"
                    ' timezone.
                    Dim t As BaseData = S2MapTimeZoneFromTimeSpec(ts, tzi)
                    If t IsNot Nothing Then
                        lAllTZs.Add(t)
                        If tzi IsNot Nothing Then
                            lAllTZIs.Add(tzi)
                        End If
                    End If
                Next
            End If
        Next
        If lAllTZs.Count > 0 Then
            ' Timezones are raised before group intervals are mapped, because
            ' S2MapTimeZoneInterval looks up each timezone's local id by external id.
            RaiseTimezonesUpdated(lAllTZs)
            lAllTimezones.AddRange(lAllTZs)
        End If
        If lAllTimeSpecs IsNot Nothing AndAlso lAllTimeSpecs.Count > 0 Then
            For Each xdcTimeSpecs As XmlDocument In lAllTimeSpecs
                Dim xmlTimeSpecs As XmlNodeList = xdcTimeSpecs.GetElementsByTagName("TIMESPEC")
                If xmlTimeSpecs IsNot Nothing AndAlso xmlTimeSpecs.Count > 0 Then
                    For Each xmlTS As XmlElement In xmlTimeSpecs
                        For Each tz As BaseData In lAllTZs
                            ' Group timezones carry their spec keys, e.g. "3,4"; a "TS_" timezone
                            ' carries its own "TS_" id, which never equals a bare spec key, so it
                            ' gets no interval here.
                            Dim sExternalIds As String = tz.external_data
                            If Not String.IsNullOrEmpty(sExternalIds) Then
                                Dim sIds() As String = sExternalIds.Split(",")
                                For Each sID As String In sIds
                                    If xmlTS("TIMESPECKEY").InnerText = sID Then
                                        Dim tzi As BaseData = S2MapTimeZoneInterval(xmlTS, tz.external_id, conn)
                                        If tzi IsNot Nothing Then
                                            lAllTZIs.Add(tzi)
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    Next
                End If
            Next
            If lAllTZIs.Count > 0 Then
                RaiseTimezoneIntervalsUpdated(lAllTZIs)
                lAllTimezoneIntervals.AddRange(lAllTZIs)
            End If
        End If
        ' True here means every page of both kinds was read; page failures have already returned
        ' False.
        Return bSuccess
    End Function

    ''' <summary>
    ''' Expands each local access level group into reader links: it asks the server for the group's
    ''' member levels and copies every reader and timezone pair already linked to those levels onto
    ''' the access level group. A failed group is logged and marks the result False while the rest
    ''' are still processed.
    ''' </summary>
    Private Function UpdateAccessLevelGroupsReaders(sSession As String, ByRef sErr As String, conn As DbConnection, ByRef lGroupsReaders As List(Of BaseData), htTimezones As Hashtable, htReaders As Hashtable, htGroupsAll As Hashtable, htGroupsReaders As Hashtable, Optional sPartitionID As String = "") As Boolean
        Dim bSuccess As Boolean = True

        ' Only access level group rows, marked by "ALG:" after the prefix, and only those of the
        ' given partition when one is given.
        Dim sSql As String = "SELECT id, external_id FROM groups WHERE external_id LIKE '" & GetExternalIDPrefix() & "ALG:%' AND deleted_at IS NULL"
        If Not String.IsNullOrEmpty(sPartitionID) Then
            sSql &= " AND external_data_2 = '" & Replace(sPartitionID, "'", "''") & "'"
        End If

        'In S2, we need to loop through each access level group and individually test for readers.
        Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSql, conn, Nothing, sErr)
        If dt IsNot Nothing Then
            'Reorganize group readers to make lookup quicker
            Dim htGroupReaders As New Hashtable
            ' Lookup from level key to (reader id, timezone id) pairs, e.g. links of a group with
            ' key "22" to readers 11 and 12 under timezones 3 and 4 give "22" with (11,3) and
            ' (12,4).
            For Each gr As GroupReaderData In lGroupsReaders
                Dim sGroupId As String = htGroupsAll(gr.group_id)
                Dim lGroupReaders As List(Of KeyValuePair(Of Integer, Integer))
                If htGroupReaders.ContainsKey(sGroupId) Then
                    lGroupReaders = htGroupReaders(sGroupId)
                Else
                    lGroupReaders = New List(Of KeyValuePair(Of Integer, Integer))
                End If
                Dim kvp As New KeyValuePair(Of Integer, Integer)(gr.reader_id, gr.timezone_id)
                lGroupReaders.Add(kvp)
                htGroupReaders(sGroupId) = lGroupReaders
            Next
            'Loop through each ACCESS LEVEL Group and add the line that way. 
            For Each r As DataRow In dt.Rows
                Dim sGroupId As String = RemoveDMPrefix(NullToString(r("external_id"), ""))
                ' Strips the marker so the key can be parsed, e.g. "ALG:15" gives 15.
                sGroupId = sGroupId.Replace("ALG:", "")
                Dim iAccessLevelGroup As Integer = -1
                Integer.TryParse(sGroupId, iAccessLevelGroup)
                ' One server call per access level group row.
                Dim lAL As List(Of Integer) = GetAccessLevelGroupFromID(sSession, iAccessLevelGroup, sErr)
                Dim iGroupID As Integer = NullToInteger(r("id"), -1)
                If lAL IsNot Nothing Then
                    For Each iAccessLevel As Integer In lAL
                        ' A level with no known links yields Nothing and adds nothing.
                        Dim lGR As List(Of KeyValuePair(Of Integer, Integer)) = htGroupReaders(iAccessLevel.ToString)
                        If lGR IsNot Nothing Then
                            For Each rdr As KeyValuePair(Of Integer, Integer) In lGR
                                Dim gr As New GroupReaderData
                                ' The external id records group, access level group, level and
                                ' reader, e.g. "40_ALG:15_AL:22_R:11"; no external_data is set on
                                ' these links.
                                gr.external_id = iGroupID & "_ALG:" & sGroupId & "_AL:" & iAccessLevel & "_R:" & rdr.Key
                                gr.group_id = iGroupID
                                gr.reader_id = rdr.Key
                                gr.timezone_id = rdr.Value
                                lGroupsReaders.Add(gr)
                            Next
                        End If
                    Next
                Else
                    RaiseLoggedEvent("Failed to get Access Level Group: " & CType(iAccessLevelGroup, String) & " " & sErr, Logging.LOG_TYPE.ERROR)
                    bSuccess = False
                End If
            Next
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Pages through access history after iLastLog; GetActivitiesXML also limits rows to the last
    ''' day. Each ACCESS row goes to the selected mapper, which sets iLastLog to that row's LOGID,
    ''' so on return it holds the last log id read.
    ''' </summary>
    Private Function LoopableUpdateOccupancy(sSession As String, ByRef sErr As String, conn As DbConnection, ByRef iLastLog As Integer, ByRef lData As List(Of BaseData), bActivities As Boolean) As Boolean
        Dim bSuccess As Boolean = True
        Dim iCur As Integer = iLastLog
        ' iCur starts at the stored pointer and is replaced by each NEXTKEY; a reply without one
        ' ends the loop.
        While iCur > -1
            Dim xmlCommand As XmlDocument = GetActivitiesXML(sSession, iCur)
            Dim xmlResponse As XmlDocument = XmlResponseFromXmlCommand(sPathNBAPI, xmlCommand, sErr)
            If xmlResponse Is Nothing Then
                bSuccess = False
            End If
            If bSuccess AndAlso ErrorCheckAndGetSession(xmlResponse, sErr) <> "" Then
                Dim iNextKey As XmlNodeList = xmlResponse.GetElementsByTagName("NEXTKEY")
                If iNextKey IsNot Nothing AndAlso iNextKey.Count > 0 Then
                    Integer.TryParse(iNextKey(0).InnerText, iCur)
                Else
                    iCur = -1
                End If
                Dim xmlAccess As XmlNodeList = xmlResponse.GetElementsByTagName("ACCESS")
                If xmlAccess IsNot Nothing Then
                    For Each xmlA As XmlElement In xmlAccess
                        Dim bd As BaseData = Nothing
                        If bActivities Then
                            bd = S2MapActivityData(xmlA, conn, iLastLog)
                        Else
                            bd = S2MapUserLastZone(xmlA, conn, iLastLog)
                        End If
                        If bd IsNot Nothing Then
                            lData.Add(bd)
                        End If
                    Next
                End If
            Else
                bSuccess = False
                RaiseLoggedEvent("Error Retrieving Occupancy Data: " & sErr, Logging.LOG_TYPE.ERROR)
                Return False
            End If
        End While
        Return bSuccess

    End Function

    ''' <summary>
    ''' Returns the APIVERSION text, or an empty string on any failure; CheckLogin and TestConnect
    ''' read an empty result as not logged in.
    ''' </summary>
    Public Function GetAPIVersion(sSession As String, ByRef sErr As String) As String
        Dim bSuccess As Boolean = True
        Dim sVersion As String = ""
        Dim xmlCommand As XmlDocument = GetAPIVersionXML(sSession)
        Dim xmlResponse As XmlDocument = XmlResponseFromXmlCommand(sPathNBAPI, xmlCommand, sErr)
        If xmlResponse Is Nothing Then
            bSuccess = False
        End If
        If bSuccess AndAlso ErrorCheckAndGetSession(xmlResponse, sErr) <> "" Then
            bSuccess = True
            Dim xmlVersion As XmlNodeList = xmlResponse.GetElementsByTagName("APIVERSION")
            If xmlVersion IsNot Nothing AndAlso xmlVersion.Count > 0 Then
                sVersion = xmlVersion(0).InnerText
            End If
        Else
            bSuccess = False
            RaiseLoggedEvent("Error checking API version: " & sErr, Logging.LOG_TYPE.ERROR)
        End If
        Return sVersion
    End Function

    ''' <summary>
    ''' Switches the session to a partition; each per-partition loop calls it on the same session
    ''' before its paging commands. Failures are logged with the partition id and return False.
    ''' </summary>
    Private Function SwitchPartition(sSession As String, sPartitionID As String) As Boolean
        Dim bSuccess As Boolean = True
        Dim sErr As String = ""
        Dim xmlCommand As XmlDocument = GetSwitchPartitionXML(sSession, sPartitionID)
        Dim xmlResponse As XmlDocument = Nothing
        xmlResponse = XmlResponseFromXmlCommand(sPathNBAPI, xmlCommand, sErr)
        If xmlResponse Is Nothing Then
            bSuccess = False
        End If
        If bSuccess AndAlso ErrorCheckAndGetSession(xmlResponse, sErr) <> "" Then
            bSuccess = True
        Else
            bSuccess = False
            RaiseLoggedEvent("Error Switching Partition: " & sPartitionID & " : " & sErr, Logging.LOG_TYPE.ERROR)
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Generic pager for delegate builders and mappers: when mapRelatedDataFunction is given it
    ''' opens its own connection and that mapper is used, otherwise mapDataFunction maps each
    ''' sElementToLoop element. Records are appended to lstAllRecords.
    ''' </summary>
    Private Function GenericGetData(sSession As String, sElementToLoop As String, GetDataFunction As GetXMLDelegate, sXPETableName As String, mapDataFunction As BaseDataDelegateMapData, mapRelatedDataFunction As BaseDataLookupTableDelegateMapData, conn As DbConnection, ByRef sErr As String, ByRef lstAllRecords As List(Of BaseData), sPartitionId As String) As Boolean
        Dim bSuccess As Boolean = True
        Dim iNextKey As Integer = 0

        If mapRelatedDataFunction IsNot Nothing Then
            conn = g_dbConn.CreateDbConnection
            conn.Open()
        End If

        While iNextKey > -1
            Dim xmlCommand As XmlDocument = GetDataFunction.Invoke(sSession, iNextKey)
            Dim xmlResponse As XmlDocument = Nothing
            xmlResponse = XmlResponseFromXmlCommand(sPathNBAPI, xmlCommand, sErr)
            If xmlResponse Is Nothing Then
                sErr = "No response returned"
                bSuccess = False
            Else
                ' An empty result from the check counts as failure and ends paging with False.
                If String.IsNullOrEmpty(ErrorCheckAndGetSession(xmlResponse, sErr)) Then
                    bSuccess = False
                End If
            End If

            If Not bSuccess Then
                RaiseLoggedEvent("Error Retrieving " & sXPETableName & ": " & sErr, Logging.LOG_TYPE.ERROR)
                Return False
            End If

            ' Elements are found anywhere below the root by tag name.
            Dim xmlGroupTypes As XmlNodeList = xmlResponse.GetElementsByTagName(sElementToLoop)
            If xmlGroupTypes IsNot Nothing AndAlso xmlGroupTypes.Count > 0 Then
                For Each r As XmlElement In xmlGroupTypes
                    Dim lGroups As List(Of BaseData) = Nothing
                    If mapRelatedDataFunction IsNot Nothing Then
                        lGroups = mapRelatedDataFunction.Invoke(r, conn, sPartitionId)
                    Else
                        lGroups = mapDataFunction.Invoke(r, sPartitionId)
                    End If
                    If lGroups IsNot Nothing Then
                        lstAllRecords.AddRange(lGroups)
                    End If
                Next
            End If
            Dim nlNextKey As XmlNodeList = xmlResponse.GetElementsByTagName("NEXTKEY")
            If nlNextKey IsNot Nothing AndAlso nlNextKey.Count > 0 Then
                Integer.TryParse(nlNextKey(0).InnerText, iNextKey)
            Else
                iNextKey = -1
            End If
        End While
        Return bSuccess
    End Function

    ''' <summary>
    ''' Pages through undeleted reader groups and maps each into links for every groups row that
    ''' references it.
    ''' </summary>
    Private Function GetAccessLevelReaders(sSession As String, conn As DbConnection, ByRef sErr As String, ByRef lstAllRecords As List(Of BaseData), htReaders As Hashtable, htTimezones As Hashtable) As Boolean
        Dim bSuccess As Boolean = True
        Dim iNextKey As Integer = 0

        While iNextKey > -1 'Using NextKeys to retreive more than 100 entries in the command. Looping until NextKey is -1
            Dim xmlCommand As XmlDocument = GetGroupsReadersXML(sSession, iNextKey)
            Dim xmlResponse As XmlDocument = Nothing
            xmlResponse = XmlResponseFromXmlCommand(sPathNBAPI, xmlCommand, sErr)
            If xmlResponse Is Nothing Then
                sErr = "No response returned"
                bSuccess = False
            Else
                If String.IsNullOrEmpty(ErrorCheckAndGetSession(xmlResponse, sErr)) Then
                    bSuccess = False
                End If
            End If
            If Not bSuccess Then
                RaiseLoggedEvent("Error Retrieving reader groups:" & sErr, Logging.LOG_TYPE.ERROR)
                Return False
            End If
            Dim xmlGroupReaders As XmlNodeList = xmlResponse.GetElementsByTagName("READERGROUP")
            If xmlGroupReaders IsNot Nothing AndAlso xmlGroupReaders.Count > 0 Then
                For Each grp As XmlElement In xmlGroupReaders
                    Dim lGroupsReaders As List(Of BaseData) = Nothing
                    lGroupsReaders = S2MapGroupsReaders(grp, conn, htReaders, htTimezones)
                    If lGroupsReaders IsNot Nothing Then
                        lstAllRecords.AddRange(lGroupsReaders)
                    End If
                Next
            End If
            Dim nlNextKey As XmlNodeList = xmlResponse.GetElementsByTagName("NEXTKEY")
            If nlNextKey IsNot Nothing AndAlso nlNextKey.Count > 0 Then
                Integer.TryParse(nlNextKey(0).InnerText, iNextKey)
            Else
                iNextKey = -1
            End If
        End While
        Return bSuccess
    End Function

    ''' <summary>
    ''' Returns the member level keys of one access level group, Nothing on failure, and an empty
    ''' list when none are listed. Each KEY text is converted to Integer as it is added.
    ''' </summary>
    Private Function GetAccessLevelGroupFromID(sSession As String, iALG As Integer, ByRef sErr As String) As List(Of Integer)
        Dim lRet As List(Of Integer) = Nothing

        Dim xmlCommand As XmlDocument = GetAccesslevelGroup(sSession, iALG)
        Dim xmlResponse As XmlDocument = Nothing
        xmlResponse = XmlResponseFromXmlCommand(sPathNBAPI, xmlCommand, sErr)
        If xmlResponse Is Nothing Then
            sErr = "No response returned"
            Return Nothing
        End If
        If ErrorCheckAndGetSession(xmlResponse, sErr) = "" Then
            Return Nothing
        Else
            Dim xmlGroupTypes As XmlNodeList = xmlResponse.GetElementsByTagName("ACCESSLEVEL")
            If xmlGroupTypes IsNot Nothing Then
                ' GetElementsByTagName returns an empty list rather than Nothing, so a reply
                ' without levels gives an empty result list.
                lRet = New List(Of Integer)
                If xmlGroupTypes.Count > 0 Then
                    For Each gt As XmlElement In xmlGroupTypes
                        lRet.Add(gt("KEY").InnerText)
                    Next
                End If
            Else
                Return Nothing
            End If
            Return lRet
        End If
    End Function

    ''' <summary>
    ''' Keeps a session alive: a stored session is tested with GetAPIVersion, and when it does not
    ''' answer, or none is stored, the old one is logged out, cleared and replaced by a new login.
    ''' The return is True when the session already answered, otherwise LogIn's result.
    ''' </summary>
    Private Function CheckLogin(ByRef sSession As String, ByRef sErr As String)
        Dim bLoggedIn As Boolean = False
        Dim bSuccess As Boolean = True
        Dim sVer As String = ""
        If Not String.IsNullOrEmpty(sSession) Then
            sVer = GetAPIVersion(sSession, sErr)
            bLoggedIn = Not String.IsNullOrEmpty(sVer)
            ' A second version check runs only when the first answered; both must answer for the
            ' session to be kept.
            If bLoggedIn Then
                sVer = GetAPIVersion(sSession, sErr)
                bLoggedIn = Not String.IsNullOrEmpty(sVer)
            End If
        End If
        If Not bLoggedIn Then
            ' LogOut's result is overwritten by LogIn's, so a failed logout of a dead session does
            ' not stop the new login.
            bSuccess = LogOut(sSession, sErr)
            sSession = ""
            bSuccess = LogIn(sSession, sErr)
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Checks credentials on a throwaway session: log in, read the API version into sAPIVersion,
    ''' then log out whenever the login worked.
    ''' </summary>
    Public Function TestConnect(ByRef sAPIVersion As String, ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = True
        Dim sSession As String = ""
        bSuccess = LogIn(sSession, sErr)
        Dim bSuccessfully_logged_in As Boolean = bSuccess
        If bSuccess Then
            sAPIVersion = GetAPIVersion(sSession, sErr)
            If sAPIVersion = "" Then
                bSuccess = False
            Else
                bSuccess = True
            End If
        End If
        If bSuccessfully_logged_in Then
            bSuccess = LogOut(sSession, sErr)
            If Not bSuccess Then
                sErr &= vbNewLine & "Successfully logged in but failed to log out"
            End If
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Logs in on a throwaway session and returns the PARTITION nodes, or Nothing when login or the
    ''' request fails.
    ''' </summary>
    Public Function LogInAndGetPartitions(ByRef sErr As String) As XmlNodeList
        Dim bSuccess As Boolean = True
        Dim bSuccessfully_logged_in As Boolean = False
        Dim sSession As String = ""
        bSuccess = LogIn(sSession, sErr)
        bSuccessfully_logged_in = bSuccess
        Dim lRet As XmlNodeList = Nothing
        If bSuccess Then
            Dim xmlCommand As XmlDocument = GetPartitionXML(sSession)
            Dim xmlResponse As XmlDocument = XmlResponseFromXmlCommand(sPathNBAPI, xmlCommand, sErr)
            If xmlResponse Is Nothing Then
                sErr = "Response Returned nothing"
                Return Nothing
            End If
            If bSuccess AndAlso ErrorCheckAndGetSession(xmlResponse, sErr) <> "" Then
                lRet = xmlResponse.GetElementsByTagName("PARTITION")
            Else
                sErr = "Error Retrieving Partitions: " & sErr
                Return Nothing
            End If
        End If
        If bSuccessfully_logged_in Then
            bSuccess = LogOut(sSession, sErr)
            If Not bSuccess Then
                sErr &= vbNewLine & "Successfully logged in but failed to log out"
            End If
        End If
        Return lRet
    End Function

    ''' <summary>
    ''' Sends the given card format command and adds each CARDFORMAT text not yet in lRet, so
    ''' formats seen in several partitions are listed once.
    ''' </summary>
    Private Function getCardFormats(xmlCommand As XmlDocument, ByRef sErr As String, ByRef lRet As List(Of String)) As Boolean
        Dim bSuccess As Boolean = True
        Dim lCardFormats As XmlNodeList = Nothing
        Dim xmlResponse As XmlDocument = XmlResponseFromXmlCommand(sPathNBAPI, xmlCommand, sErr)
        If xmlResponse Is Nothing Then
            sErr &= vbNewLine & "Response Returned nothing"
            Return False
        End If
        If ErrorCheckAndGetSession(xmlResponse, sErr) = "" Then
            sErr &= vbNewLine & "Error Retrieving Card Formats: " & sErr
            Return False
        End If
        lCardFormats = xmlResponse.GetElementsByTagName("CARDFORMAT")
        If lCardFormats IsNot Nothing Then
            For Each gt As XmlElement In lCardFormats
                If Not lRet.Contains(gt.InnerText) Then
                    lRet.Add(gt.InnerText)
                End If
            Next
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Collects card format names from every system partition on one throwaway session; the command
    ''' document is built once and reused, a partition that cannot be switched to is skipped, and
    ''' the first failing request stops the loop. The list is returned even when login failed, then
    ''' empty.
    ''' </summary>
    Public Function LogInAndGetCardFormats(ByRef sErr As String) As List(Of String)
        Dim bSuccess As Boolean = False
        Dim bSuccessfully_logged_in As Boolean = False
        Dim sSession As String = ""
        Dim lRet As New List(Of String)
        bSuccess = LogIn(sSession, sErr)
        bSuccessfully_logged_in = bSuccess
        Dim xmlCommand As XmlDocument = GetCardFormatXML(sSession)
        If bSuccess Then
            If m_lsSystemPartitionIDs.Count > 0 Then
                For Each sPartition As String In m_lsSystemPartitionIDs
                    If SwitchPartition(sSession, sPartition) Then
                        If Not getCardFormats(xmlCommand, sErr, lRet) Then
                            Exit For
                        End If
                    End If
                Next
            Else
                getCardFormats(xmlCommand, sErr, lRet)
            End If
        End If

        If bSuccessfully_logged_in Then
            bSuccess = LogOut(sSession, sErr)
            If Not bSuccess Then
                sErr &= vbNewLine & "Successfully logged in but failed to log out"
            End If
        End If
        Return lRet
    End Function

    ''' <summary>
    ''' Builds a lookup from a table, by default external id without prefix to local id; other key
    ''' columns are used as stored. Only undeleted rows carrying this manager's external id prefix
    ''' are read.
    ''' </summary>
    Private Function getHashFromTable(sTable As String, conn As DbConnection, ByRef sErr As String, Optional sHashKey As String = "external_id", Optional sHashValue As String = "id") As Hashtable
        Dim htRet As New Hashtable
        Dim sSql = "SELECT {0}, {1} FROM {2} WHERE deleted_at IS NULL AND external_id IS NOT NULL "
        If Not String.IsNullOrEmpty(GetExternalIDPrefix) Then
            sSql &= " AND external_id LIKE '" & GetExternalIDPrefix() & "%' "
        End If
        ' Placeholders are value column, key column and table, e.g. groups keyed by name gives
        ' SELECT id, name FROM groups followed by the filters.
        Dim dt As DataTable = g_dbConn.GetDataTableBySQL(String.Format(sSql, sHashValue, sHashKey, sTable), conn, Nothing, sErr)
        If dt IsNot Nothing Then
            For Each r As DataRow In dt.Rows
                If sHashKey = "external_id" Then
                    htRet(RemoveDMPrefix(r(sHashKey))) = r(sHashValue)
                Else
                    htRet(r(sHashKey)) = r(sHashValue)
                End If
            Next
        End If
        Return htRet
    End Function

#End Region

#Region "S2 Commands"

    ''' <summary>
    ''' Logs in with the stored credentials and on success writes the new session id into sSession;
    ''' exceptions become False with their text in sErr.
    ''' </summary>
    Private Function LogIn(ByRef sSession As String, ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = True
        If String.IsNullOrEmpty(m_sURL) Then
            sErr = "Empty Server Address"
            bSuccess = False
        Else
            Try
                Dim xmlCommand As XmlDocument = GetLogInXML()
                Dim xmlResponse As XmlDocument = XmlResponseFromXmlCommand(sPathNBAPI, xmlCommand, sErr)
                If xmlResponse Is Nothing Then
                    bSuccess = False
                Else
                    ' For a Login reply the session is the sessionid attribute on the reply's
                    ' root.
                    sSession = ErrorCheckAndGetSession(xmlResponse, sErr)
                    If sSession = "" Then
                        bSuccess = False
                    End If
                End If
                If Not bSuccess Then
                    RaiseLoggedEvent("Failed to log in: " & sErr, Logging.LOG_TYPE.ERROR)
                End If
            Catch ex As Exception
                sErr = GetExceptionText(ex)
                bSuccess = False
            End Try
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Logs out a session. bLogOut starts True and ErrorCheckAndGetSession only ever sets it to
    ''' True, so any parsed reply counts as logged out; only no reply, an empty address or an
    ''' exception give False.
    ''' </summary>
    Private Function LogOut(sSession As String, ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = True
        If String.IsNullOrEmpty(m_sURL) Then
            sErr = "Empty Server Address"
            bSuccess = False
        Else
            Try
                Dim xmlCommand As XmlDocument = GetLogOutXML(sSession)
                Dim xmlResponse As XmlDocument = XmlResponseFromXmlCommand(sPathNBAPI, xmlCommand, sErr)
                If xmlResponse Is Nothing Then
                    bSuccess = False
                Else
                    Dim bLoggedOut As Boolean = True
                    ErrorCheckAndGetSession(xmlResponse, sErr, bLoggedOut)
                    bSuccess = bLoggedOut
                End If
            Catch ex As Exception
                sErr = GetExceptionText(ex)
                bSuccess = False
            End Try
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Reports one local activity to the server. Alarm activities return -1 at once. The door and
    ''' its entry and exit readers are looked up, a direction is picked, the user's external id,
    ''' card format and facility code are read, and then either a Wiegand post to a Freedom board or
    ''' an InsertActivity command is sent. Returns 0 on success, 1 for unusable input and -2 for
    ''' database errors, with the other codes noted below.
    ''' </summary>
    Public Overrides Function AddActivity(obj As ActivityData, sender As Object, ByRef sErr As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As modXPEModelDataTypes.ACTIVITY_RESULT
        If TypeOf obj Is AlarmActivityData Then
            Return CType(-1, ACTIVITY_RESULT)
        End If
        Dim sSession As String = m_sActivitySendSession
        Dim returnCode As modXPEModelDataTypes.ACTIVITY_RESULT = 0
        Dim success As Boolean = True
        Dim sExternalUserID As String = ""
        Dim sBadgeExtID As String = ""
        Dim sCardFormat As String = ""
        Dim sEncodeNumber As String = ""
        Dim sOptionText As String = ""
        Dim bIsEntry As Boolean = False
        Dim sExternalReader As String = ""
        Dim sExternalPortal As String = ""
        Dim sPortalDesc As String = ""
        Dim sFreedomIP As String = ""
        Dim sFreedomPort As String = ""
        Dim sFreedomKey As String = ""
        Dim sFreedomSuccess As String = ""
        Dim sFreedomResponseType As String = ""
        Dim bFreedomRelaySense As Boolean = False
        Dim sActivityDirection As String = ""
        Dim iFacilityCode As Integer = -1
        Dim sHexData As String = ""
        Dim sSQL As String = "SELECT d.zone_2_id, " &
                "rIN.external_id as external_entry_reader, rOUT.external_id as external_exit_reader, " &
                "rIN.freedom_key as entry_freedom_key, rIN.freedom_ip as entry_freedom_ip, " &
                "rIN.freedom_port as entry_freedom_port, rIN.freedom_relay_sense as entry_freedom_relay_sense, " &
                "rIN.freedom_success as entry_freedom_success, rIN.freedom_response_type as entry_freedom_response_type, " &
                "rOUT.freedom_key as exit_freedom_key, rOUT.freedom_ip as exit_freedom_ip, rOUT.freedom_port as exit_freedom_port, " &
                "rOUT.freedom_relay_sense as exit_freedom_relay_sense, " &
                "rOUT.freedom_success as exit_freedom_success, rOUT.freedom_response_type as exit_freedom_response_type, " &
                "d.name as external_door_name, rIn.external_data as external_entry_portal, rOUT.external_data as external_exit_portal, " &
                "d.external_data "
        ' Badge activities are found through their door; muster and verify activities through
        ' their reader and its door, with every joined row required to be undeleted.
        If TypeOf obj Is BadgeActivityData Then
            sSQL &= " FROM doors d " &
                "LEFT JOIN readers rIN ON d.external_entry_reader_id = rIN.id " &
                "LEFT JOIN readers rOUT ON d.external_exit_reader_id = rOUT.id " &
                "WHERE d.id = " & obj.door_id
        ElseIf TypeOf obj Is MusterActivityData Or TypeOf obj Is VerifyActivityData Then
            sSQL &= " FROM readers r
                           LEFT JOIN doors d ON d.id = r.door_id 
                           LEFT JOIN readers rIN ON d.external_entry_reader_id = rIN.id 
                           LEFT JOIN readers rOUT ON d.external_exit_reader_id = rOUT.id 
                           WHERE d.deleted_at IS NULL AND r.deleted_at IS NULL AND rIN.deleted_at IS NULL
                           AND rOUT.deleted_at IS NULL AND r.id = " & obj.reader_id
        End If
        RaiseLoggedEvent("DB Query: " & sSQL, Logging.LOG_TYPE.DATABASE)
        Dim dr As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans, sErr)
        ' Anything but exactly one row, e.g. no door or a deleted reader, gives 1.
        If dr Is Nothing Then
            Return CType(-2, ACTIVITY_RESULT) 'DATABASE ERROR
        ElseIf dr.Count <> 1 Then
            sErr = "Activity invalid doors data."
            Return CType(1, ACTIVITY_RESULT)
        Else
            ' Entry when the door's zone_2_id equals the activity's end zone, e.g. zone_2_id 7 and
            ' zone_end_id 7 pick the entry reader; muster activities always use the exit reader.
            If TypeOf obj Is BadgeActivityData Or TypeOf obj Is VerifyActivityData Then
                bIsEntry = NullToInteger(dr(0)("zone_2_id"), -1) = obj.zone_end_id
            ElseIf TypeOf obj Is MusterActivityData Then
                bIsEntry = False
            End If
            If bIsEntry Then
                sExternalReader = RemoveDMPrefix(NullToString(dr(0)("external_entry_reader"), ""))
                sExternalPortal = NullToString(dr(0)("external_entry_portal"), "")
                sActivityDirection = "entry"
                sFreedomKey = NullToString(dr(0)("entry_freedom_key"), "")
                sFreedomIP = NullToString(dr(0)("entry_freedom_ip"), "")
                sFreedomPort = NullToString(dr(0)("entry_freedom_port"), "")
                bFreedomRelaySense = NullToBoolean(dr(0)("entry_freedom_relay_sense"))
                sFreedomResponseType = NullToString(dr(0)("entry_freedom_response_type"), "")
                sFreedomSuccess = NullToString(dr(0)("entry_freedom_success"), "")
            Else
                sExternalReader = RemoveDMPrefix(NullToString(dr(0)("external_exit_reader"), ""))
                sExternalPortal = NullToString(dr(0)("external_exit_portal"), "")
                sActivityDirection = "exit"
                sFreedomKey = NullToString(dr(0)("exit_freedom_key"), "")
                sFreedomIP = NullToString(dr(0)("exit_freedom_ip"), "")
                sFreedomPort = NullToString(dr(0)("exit_freedom_port"), "")
                bFreedomRelaySense = NullToBoolean(dr(0)("exit_freedom_relay_sense"))
                sFreedomResponseType = NullToString(dr(0)("exit_freedom_response_type"), "")
                sFreedomSuccess = NullToString(dr(0)("exit_freedom_success"), "")
            End If
            sPortalDesc = NullToString(dr(0)("external_door_name"), "")
            ' The door's external_data holds the partition id written by S2MapDoor; it picks the
            ' partition for InsertActivity.
            sOptionText = NullToString(dr(0)("external_data"), "")
            ' A door without external reader or portal ids was not synced from the server and
            ' gives 1.
            If String.IsNullOrEmpty(sExternalPortal) Or String.IsNullOrEmpty(sExternalReader) Then
                sErr = "Activity was created at a door that is not integrated.  Activity ID- " & obj.id
                returnCode = 1 'INVALID DOOR
            Else
                sSQL = "SELECT u.external_id, b.external_data, b.facility_code
                           FROM users u 
                           LEFT JOIN badges b ON b.user_id = u.id 
                           WHERE u.id = " & obj.user_id & " AND b.badge_no = '" & Replace(obj.badge_no, "'", "''") & "' "
                Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSQL, Nothing, Nothing, "")
                If dt Is Nothing Then
                    Return CType(-2, ACTIVITY_RESULT) 'DATABASE ERROR
                Else
                    ' With no matching user and badge row the user id stays empty, and the command
                    ' is sent as an unknown-user activity.
                    If dt.Rows.Count > 0 Then
                        sExternalUserID = RemoveDMPrefix(NullToString(dt.Rows(0)("external_id"), ""))
                        sCardFormat = NullToString(dt.Rows(0)("external_data"), "")
                        Dim sFacCode As String = NullToString(dt.Rows(0)("facility_code"), "")
                        If Not String.IsNullOrEmpty(sFacCode) Then
                            Integer.TryParse(sFacCode, iFacilityCode)
                        End If
                        ' A matched user without an external id returns 0 and nothing is sent.
                        If String.IsNullOrEmpty(sExternalUserID) Then
                            Return CType(0, ACTIVITY_RESULT)
                        End If
                    End If

                    If m_bUseFreedomMode Then  'Should use freedom mode instead of sending username/badge data
                        ' When the door's reader has no board address or port, the activity's own
                        ' reader row is tried.
                        If String.IsNullOrEmpty(sFreedomIP) OrElse String.IsNullOrEmpty(sFreedomPort) Then
                            Dim sSQL3 = "SELECT freedom_key, freedom_ip, freedom_port, freedom_success, freedom_response_type, freedom_relay_sense FROM readers where id = " & obj.reader_id
                            Dim dtReaderFreedom As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL3, conn, trans, sErr)
                            If dtReaderFreedom IsNot Nothing AndAlso dtReaderFreedom.Count = 1 Then
                                sFreedomIP = NullToString(dtReaderFreedom(0)("freedom_ip"), "")
                                sFreedomPort = NullToString(dtReaderFreedom(0)("freedom_port"), "")
                                sFreedomKey = NullToString(dtReaderFreedom(0)("freedom_key"), "")
                                sFreedomSuccess = NullToString(dtReaderFreedom(0)("freedom_success"), "")
                                sFreedomResponseType = NullToString(dtReaderFreedom(0)("freedom_response_type"), "")
                                bFreedomRelaySense = NullToBoolean(dtReaderFreedom(0)("freedom_relay_sense"))
                            End If
                        End If
                        If String.IsNullOrEmpty(sFreedomIP) OrElse String.IsNullOrEmpty(sFreedomPort) Then
                            sErr = "No Freedom board configured for this activity.  Cannot push"
                            Return CType(1, ACTIVITY_RESULT)
                        End If
                        Dim bIsMusterOrSearch As Boolean = False
                        Dim sRawData As String = ""
                        ' full_text is parsed as URL parameters for the raw badge data and the
                        ' searched flag.
                        sRawData = ParseURL(obj.full_text, "raw_badge_data")
                        Boolean.TryParse(ParseURL(obj.full_text, "searched"), bIsMusterOrSearch)
                        If TypeOf (obj) Is MusterActivityData OrElse bIsMusterOrSearch Then
                            ' Muster or searched activities rebuild the raw data from the badge
                            ' number: the card format's bit count picks a Wiegand format, and the
                            ' data becomes "0x", the bit count in hex, then the badge hex, e.g. 26
                            ' bits give "0x1A" followed by the badge hex. A format missing from
                            ' the table gives a bit count of 0.
                            Dim kvp As KeyValuePair(Of String, Integer) = m_htCardFormats(sCardFormat)
                            Dim iNumBits As Integer = kvp.Value
                            ' Wiegand formats are loaded from the host settings on first use.
                            If g_aWF Is Nothing Then
                                ReadWiegandFormats(XPressEntryServicesHost.modXpressEntry.g_Settings.WiegandFormatData, "")
                            End If
                            Dim wf As modWiegandFormats.WIEGAND_FORMAT = Array.Find(g_aWF, Function(element) element.Number_Bits = iNumBits)
                            ' Without a matching format, or with a badge number of 0 or less, the
                            ' raw data from full_text is used unchanged.
                            If wf IsNot Nothing AndAlso obj.badge_no > 0 Then
                                Dim sBadgeHexData As String = XPressEntryServicesHost.modXpressEntry.CalculateRawBadgeData(obj.badge_no, iFacilityCode, wf.Format_Name, False)
                                Dim sFormat As String = iNumBits.ToString("X").ToUpper
                                sRawData = "0x" & sFormat & sBadgeHexData
                            End If
                        Else
                            'We passed up raw data
                        End If
                        sHexData = sRawData

                        If Not String.IsNullOrEmpty(sHexData) Then
                            ' The SendWiegand result is compared with 0; anything else returns
                            ' ACTIVITY_SEND_SUCCESS_PARSING_NOT_SUPPORTED.
                            success = (CType(SendWiegand(sFreedomKey, sFreedomIP, sFreedomPort, sActivityDirection, sHexData, bFreedomRelaySense, sFreedomResponseType, sFreedomSuccess, obj.entry_granted, sErr), Integer) = 0)
                            returnCode = If(success, 0, modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_SEND_SUCCESS_PARSING_NOT_SUPPORTED)
                        Else
                            success = False
                            returnCode = 1
                            sErr = "Invalid Hex Data: " & sErr
                        End If
                    Else
                        ' InsertActivity path: the badge number is sent as the encoded number, the
                        ' granted flag as the activity type, and the activity's local time as the
                        ' activity text.
                        sBadgeExtID = obj.badge_no
                        Dim sAccessGranted As String = IIf(obj.entry_granted, "ACCESSGRANTED", "ACCESSDENIED")
                        Dim sAccessDetails As String = ""
                        sEncodeNumber = obj.timestamp.ToLocalTime  'Conversion of UTC to local time
                        'Add logic for activity Details for Deny Reasons
                        If Not obj.entry_granted Then
                            If obj.user_id < 1 Then
                                sAccessDetails = ACCESS_DENIED_DETAILS.UNKNOWN.ToString  'Need to break out what it really could be otherwise.  
                            ElseIf obj.notes.ToUpper.StartsWith("DENY") OrElse obj.notes.ToUpper.StartsWith("ACCESS DENIED") Then
                                sAccessDetails = ACCESS_DENIED_DETAILS.LOCATION.ToString
                            ElseIf obj.notes.ToUpper.Contains("EXPIRED") Then
                                sAccessDetails = ACCESS_DENIED_DETAILS.EXPIRED.ToString
                            ElseIf obj.notes.ToUpper.Contains("DISABLED") Then
                                sAccessDetails = ACCESS_DENIED_DETAILS.DISABLED.ToString
                            ElseIf obj.notes.ToUpper.Contains("LOST") Then
                                sAccessDetails = ACCESS_DENIED_DETAILS.DISABLED.ToString
                            ElseIf obj.notes.ToUpper.Contains("INACTIVE") Then
                                sAccessDetails = ACCESS_DENIED_DETAILS.DISABLED.ToString
                            ElseIf obj.notes.ToUpper.Contains("NOT ACTIVE YET") Then
                                sAccessDetails = ACCESS_DENIED_DETAILS.DISABLED.ToString
                            ElseIf obj.notes.ToUpper.Contains("NOT AT THIS TIME") Then
                                sAccessDetails = ACCESS_DENIED_DETAILS.TIME.ToString
                            ElseIf obj.notes.ToUpper.Contains("DENY ANTIPASSBACK") Then
                                sAccessDetails = ACCESS_DENIED_DETAILS.LOCATION.ToString
                            ElseIf obj.notes.ToUpper.Contains("INVALID FACILITY CODE") Then
                                sAccessDetails = ACCESS_DENIED_DETAILS.LOCATION.ToString
                            Else
                                sAccessDetails = ACCESS_DENIED_DETAILS.UNKNOWN.ToString
                            End If
                        End If

                        Dim iPartitionID As Integer = -1
                        If Not String.IsNullOrEmpty(sOptionText) Then
                            Integer.TryParse(sOptionText, iPartitionID)
                        End If
                        ' Non-numeric or non-positive partition text falls back to partition "1".
                        If iPartitionID > 0 Then
                            success = SwitchPartition(sSession, iPartitionID.ToString)
                        Else
                            success = SwitchPartition(sSession, "1")
                        End If
                        ' If the switch failed, success stays False and any reply is treated as
                        ' not parsed.
                        Dim xmlCommand As XmlDocument = GetInsertActivityXML(sSession, sExternalUserID, sExternalReader, sExternalPortal, sBadgeExtID, sAccessGranted, sCardFormat, sEncodeNumber, sAccessDetails, sPortalDesc)
                        Dim xmlResponse As XmlDocument = XmlResponseFromXmlCommand(sPathNBAPI, xmlCommand, sErr)
                        If xmlResponse Is Nothing Then
                            success = False
                            ' Only this exact message, set by XmlResponseFromXmlCommand when the
                            ' connection was refused, maps to -1.
                            If sErr = "Unable to connect to remote server" Then
                                returnCode = CType(-1, modXPEModelDataTypes.ACTIVITY_RESULT)
                            Else
                                returnCode = modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_SEND_SUCCESS_PARSING_NOT_SUPPORTED
                            End If
                        ElseIf success AndAlso ErrorCheckAndGetSession(xmlResponse, sErr) <> "" Then
                            returnCode = 0
                        Else
                            returnCode = modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_SEND_SUCCESS_PARSING_NOT_SUPPORTED
                        End If

                    End If

                End If
            End If
        End If
        Return returnCode
    End Function

    ''' <summary>
    ''' Sends queued local activities through the base class on the activity-send session after
    ''' refreshing it with CheckLogin; AddActivity reads the same session field. Returns False when
    ''' sending to the server is turned off.
    ''' </summary>
    Public Overrides Function SendXPressEntryActivitiesToDM(sender As Object) As Boolean
        If Not m_bActivitiesToDM Then
            Return False
        End If
        'Do not need to SWITCH PARTITIONS as this is receiving activities 
        Dim sErr As String = ""
        Dim bSuccess As Boolean = CheckLogin(m_sActivitySendSession, sErr)
        If bSuccess Then
            bSuccess = MyBase.SendXPressEntryActivitiesToDM(m_sActivitySendSession)
        Else
            RaiseLoggedEvent("Error on Login in SendXPressEntryActivitiesToDM: " & sErr, Logging.LOG_TYPE.ERROR)
        End If
        Return bSuccess
    End Function

#End Region

#Region "S2 XML Commands"

    ''' <summary>
    ''' Checks a reply and returns its session id, "Success but no data" for a fail reply whose
    ''' ERRMSG is "not found", or an empty string; callers treat any non-empty result as success. In
    ''' logout mode no session is read and bLogOut is set instead.
    ''' </summary>
    Private Function ErrorCheckAndGetSession(xmlResponse As XmlDocument, ByRef sErr As String, Optional ByRef bLogOut As Boolean = False) As String
        Dim sSession As String = ""
        Dim nlAPIError As XmlNodeList = xmlResponse.GetElementsByTagName("APIERROR")
        If nlAPIError IsNot Nothing AndAlso nlAPIError.Count > 0 Then
            ' Each APIERROR code is appended to sErr as its message on its own line; unknown codes
            ' add an empty line.
            For Each xn As XmlNode In nlAPIError
                Dim iError As Integer = -1
                Integer.TryParse(xn.InnerText, iError)
                sErr &= ReturnErrorTextFromErrCode(iError) & vbNewLine
            Next
        Else
            Dim nlCode As XmlNodeList = xmlResponse.GetElementsByTagName("CODE")
            If nlCode Is Nothing OrElse nlCode.Count = 0 Then
                sErr = "No Error Returned but the expected CODE element was not found"
            Else
                ' Codes compare in lower case; "success", "not found" and any code containing "no
                ' results" are accepted.
                Dim sCode As String = nlCode(0).InnerText
                'Can have success. but if there is no groups returned it can just have an error messages of "not found"
                'Can also have "No data in grid."
                If sCode.ToLower = "success" Or sCode.ToLower = "not found" Or sCode.ToLower.Contains("no results") Then
                    If Not bLogOut Then
                        ' The reply's root must carry a sessionid attribute here, or reading Value
                        ' throws.
                        sSession = xmlResponse.DocumentElement.Attributes("sessionid").Value
                    Else
                        bLogOut = True
                    End If
                ElseIf sCode.ToLower = "fail" Then
                    Dim nlErrMsg As XmlNodeList = xmlResponse.GetElementsByTagName("ERRMSG")
                    If nlErrMsg IsNot Nothing AndAlso nlErrMsg.Count > 0 Then
                        If nlErrMsg(0).InnerText.ToLower = "not found" Then
                            If Not bLogOut Then
                                sSession = "Success but no data"
                            Else
                                bLogOut = True
                            End If
                        Else
                            ' Other fail replies replace sErr with the ERRMSG text and return an
                            ' empty string.
                            sErr = nlErrMsg(0).InnerText
                        End If
                    End If
                End If
            End If
        End If
        Return sSession
    End Function

    Private Function ReturnErrorTextFromErrCode(iCode As Integer) As String
        Dim sErr = ""
        Select Case iCode
            Case API_ERROR.FAILED_TO_INITIALIZE
                sErr = "The API failed to initialize"
            Case API_ERROR.API_NOT_ENABLED
                sErr = "The API is not enabled on the system.  To enable API on your S2 NetBox Configuration, select the Enabled check box on the Data Integration tab on the Network Controller page."
            Case API_ERROR.INVALID_API_COMMAND
                sErr = "The call contains an invalid API command."
            Case API_ERROR.UNABLE_TO_PARSE_REQUEST
                sErr = "The API was unable to parse the command request."
            Case API_ERROR.AUTHENTICATION_FAILURE
                sErr = "There was an authentication failure.  Refer to options for configuring authentication to work with the API."
            Case API_ERROR.UNKNOWN_COMMAND
                sErr = "The XML code contains an unknown command.  Check the syntax of the command request."
        End Select
        Return sErr
    End Function

    ''' <summary>
    ''' Builds the NETBOX-API root; the sessionid attribute is added only for a non-empty session,
    ''' so Login goes without one.
    ''' </summary>
    Private Function GetSessionHeader(doc As XmlDocument, sSession As String) As XmlElement
        Dim xmlHeader As XmlElement = doc.CreateElement("NETBOX-API")
        If sSession <> "" Then
            Dim xmlSessionAttribute As XmlAttribute = doc.CreateAttribute("sessionid")
            xmlSessionAttribute.Value = sSession
            xmlHeader.Attributes.Append(xmlSessionAttribute)
        End If
        Return xmlHeader
    End Function

    'These additional params and attributes are added by default by RestSharp. Don't need to add them in here.
    '<NBAPI_PARAMETER name="IF_MODIFIED_SINCE"></NBAPI_PARAMETER>
    '<NBAPI_PARAMETER name="SESSION_ID"></NBAPI_PARAMETER>
    '<NBAPI_PARAMETER name="TIME_ZONE_OFFSET">240</NBAPI_PARAMETER>
    '<NBAPI_ATTRIBUTE name="REMOTE_ADDR">192.168.5.50</NBAPI_ATTRIBUTE>
    '<NBAPI_ATTRIBUTE name="WEBAUTHDOMAIN"></NBAPI_ATTRIBUTE>
    '<NBAPI_ATTRIBUTE name="WEBAUTHUSER"></NBAPI_ATTRIBUTE>
    Private Function CreateXMLCommand(sCommandName As String, dParams As Dictionary(Of String, Object), sSession As String, Optional bAddNum As Boolean = True, Optional bAddTZOFFSET As Boolean = False, Optional bRequiresMACIfNoUserAuth As Boolean = True) As XmlDocument
        Dim xmlDoc As New XmlDocument
        Try
            Dim xmlCommandTop As XmlElement = GetSessionHeader(xmlDoc, sSession)
            Dim xmlCommand As XmlElement = xmlDoc.CreateElement("COMMAND")
            Dim xmlNameAttribute As XmlAttribute = xmlDoc.CreateAttribute("name")
            xmlNameAttribute.Value = sCommandName
            xmlCommand.Attributes.Append(xmlNameAttribute)
            If bAddNum Then
                Dim xmlNumAttribute As XmlAttribute = xmlDoc.CreateAttribute("num")
                xmlNumAttribute.Value = "1"
                xmlCommand.Attributes.Append(xmlNumAttribute)
            End If
            If bAddTZOFFSET Then
                Dim xmlDateFormatAttribute As XmlAttribute = xmlDoc.CreateAttribute("DATEFORMAT")
                xmlDateFormatAttribute.Value = "TZOFFSET"
                xmlCommand.Attributes.Append(xmlDateFormatAttribute)
            End If
            If dParams IsNot Nothing AndAlso dParams.Count > 0 Then
                Dim xmlCommandParams As XmlElement = xmlDoc.CreateElement("PARAMS")
                For Each kv As KeyValuePair(Of String, Object) In dParams
                    CreateAndAppendChildElement(xmlDoc, kv, xmlCommandParams)
                Next
                xmlCommand.AppendChild(xmlCommandParams)
            End If
            xmlCommandTop.AppendChild(xmlCommand)
            xmlDoc.AppendChild(xmlCommandTop)

        Catch ex As Exception
            RaiseLoggedEvent("Failed to create XML Command: " & GetExceptionText(ex) & vbNewLine & "Command: " & sCommandName, Logging.LOG_TYPE.ERROR)
        End Try
        Return xmlDoc
    End Function

    ''' <summary>
    ''' Strings, integers and dates become element text; any other value must be a KeyValuePair(Of
    ''' String, Object) and becomes a nested element, e.g. ACCESSLEVELS holding ACCESSLEVEL "All
    ''' Reader Access". Other value types throw, which CreateXMLCommand catches.
    ''' </summary>
    Private Sub CreateAndAppendChildElement(xmlDoc As XmlDocument, kv As KeyValuePair(Of String, Object), ByRef xmlParent As XmlElement)
        Dim el As XmlElement = xmlDoc.CreateElement(kv.Key)
        If TypeOf kv.Value Is String Or TypeOf kv.Value Is Integer Or TypeOf kv.Value Is DateTime Then
            el.InnerText = kv.Value
            xmlParent.AppendChild(el)
            Return
        End If
        Dim kvUnknown As KeyValuePair(Of String, Object) = kv.Value
        CreateAndAppendChildElement(xmlDoc, kvUnknown, el)
        xmlParent.AppendChild(el)
    End Sub

    ''' <summary>
    ''' Posts a command to m_sURL plus sPath and parses the reply into an XmlDocument, returning
    ''' Nothing on any failure with a reason in sErr or in the error log. Successful exchanges are
    ''' logged with request and reply.
    ''' </summary>
    Private Function XmlResponseFromXmlCommand(sPath As String, xmlDoc As XmlDocument, ByRef sErr As String) As XmlDocument
        Dim xmlRet As XmlDocument = Nothing
        Try
            Dim sFullPath As String = ""
            If String.IsNullOrEmpty(m_sURL) Then
                sErr = "Empty Server Address"
                Return Nothing
            End If
            ' The trailing slash is added to the field itself, so later callers see the normalised
            ' address.
            If Not m_sURL.EndsWith("/") Then
                m_sURL &= "/"
            End If
            sFullPath = m_sURL & sPath
            If xmlDoc Is Nothing OrElse xmlDoc.OuterXml.Length = 0 Then
                sErr = "Failed to create XML command"
                Return Nothing
            End If

            Dim sXML As String = xmlDoc.InnerXml
            ' The byte array only guards against an empty body; the string itself is what is sent.
            Dim b() As Byte = System.Text.Encoding.Default.GetBytes(xmlDoc.InnerXml)
            If b Is Nothing OrElse b.Length = 0 Then
                sErr = "Failed to get Bytes From XML"
                Return Nothing
            End If
            Dim client As RestClient = BuildRestClient(m_sURL)
            client.FollowRedirects = False 'To handle the logout command
            Dim request As New RestRequest(sPath, Method.POST)
            ' RestSharp uses the parameter name as the content type of the raw request body here.
            request.AddParameter("application/xml", sXML, ParameterType.RequestBody)
            ' Execute reports HTTP and transport failures through IsSuccessful and the error
            ' fields rather than by throwing.
            Dim response As IRestResponse = client.Execute(request)
            If response.IsSuccessful Then
                Dim sRet As String = response.Content
                Dim sLogRequest As String = sXML
                ' Requests carrying a PASSWORD element, i.e. Login, are replaced by a placeholder
                ' in the log.
                If xmlDoc.GetElementsByTagName("PASSWORD").Count > 0 Then
                    sLogRequest = "(login request not logged)"
                End If
                RaiseLoggedEvent("Path: " & sFullPath & vbNewLine & "Request: " & sLogRequest & vbNewLine & "Response: " & sRet, Logging.LOG_TYPE.DATABASE)
                If sRet.Length = 0 Then
                    sErr = "No Reponse from Server"
                Else
                    xmlRet = New XmlDocument
                    ' Malformed XML throws into the Catch, which appends the exception text to
                    ' sErr and returns Nothing.
                    xmlRet.LoadXml(sRet)
                End If
            Else
                ' Failed HTTP replies are logged with body, error message and exception text; sErr
                ' is set only for a refused connection, to the exact text AddActivity checks for.
                Dim sErrMsg As String = response.Content
                If Not String.IsNullOrEmpty(response.Content) Then
                    sErrMsg = response.Content
                End If
                If Not String.IsNullOrEmpty(response.ErrorMessage) Then
                    sErrMsg &= vbNewLine & response.ErrorMessage
                End If
                If response.ErrorException IsNot Nothing Then
                    sErrMsg &= vbNewLine & GetExceptionText(response.ErrorException)
                    If TypeOf response.ErrorException Is System.Net.WebException Then
                        If response.ErrorException.Message.Contains("Unable to connect to the remote server") Then
                            sErr = "Unable to connect to remote server"
                        End If
                    End If
                End If
                RaiseLoggedEvent(sErrMsg, Logging.LOG_TYPE.ERROR)
            End If
        Catch ex As Exception
            sErr &= " " & GetExceptionText(ex)
        End Try
        Return xmlRet
    End Function


    Public Function IgnoreSSL() As Boolean
        Return True
    End Function

    Private Function BuildRestClient(sRoute As String) As IRestClient
        Dim client = New RestClient(sRoute)

        Return client
    End Function


    Private Function GetAPIVersionXML(sSession As String) As XmlDocument
        Dim sCommand As String = "GetAPIVersion"
        Return CreateXMLCommand(sCommand, Nothing, sSession)
    End Function

    Private Function GetLogInXML() As XmlDocument
        Dim sCommand As String = "Login"
        Dim dParams As New Dictionary(Of String, Object)
        dParams.Add("USERNAME", m_UserName)
        dParams.Add("PASSWORD", m_Password)
        ' Login is sent without a session id.
        Return CreateXMLCommand(sCommand, dParams, "")
    End Function

    Private Function GetLogOutXML(sSession As String) As XmlDocument
        Dim sCommand As String = "Logout"
        Return CreateXMLCommand(sCommand, Nothing, sSession)
    End Function

    Private Function GetSwitchPartitionXML(sSession As String, sPartitionID As String) As XmlDocument
        Dim sCommand As String = "SwitchPartition"
        Dim dParams As New Dictionary(Of String, Object)
        dParams.Add("PARTITIONKEY", sPartitionID)
        Return CreateXMLCommand(sCommand, dParams, sSession)
    End Function

    ''' <summary>
    ''' Unknown users, with an empty id, are sent as a user activity whose text names the portal
    ''' description and card number; known users send portal, reader, person, card format, encoded
    ''' number, type, details and text.
    ''' </summary>
    Private Function GetInsertActivityXML(sSession As String, sExternalUserID As String, sExternalReaderID As String, sExternalPortalID As String, sEncodeNum As String, sActivityType As String, sCardFormat As String,
                                          sActivityText As String, sDetails As String, sPortalDescription As String) As XmlDocument
        Dim sCommand As String = "InsertActivity"
        Dim dParams As New Dictionary(Of String, Object)
        If String.IsNullOrEmpty(sExternalUserID) Then 'sends activities for unknown users as user activities with terminal name in the door spot and no user name. Activities at unknown readers are DOOR activities.
            dParams.Add("ACTIVITYTYPE", "USERACTIVITY")
            dParams.Add("ACTIVITYTEXT", "UNKNOWN User at " & sPortalDescription & ". Card ID- " & sEncodeNum)
        Else
            dParams.Add("ACTIVITYTYPE", sActivityType)
            dParams.Add("DETAILS", sDetails)
            dParams.Add("PORTALKEY", sExternalPortalID)
            dParams.Add("READERKEY", sExternalReaderID)
            dParams.Add("PERSONID", sExternalUserID)
            dParams.Add("CARDFORMAT", sCardFormat)
            dParams.Add("ENCODEDNUM", sEncodeNum)
            dParams.Add("ACTIVITYTEXT", sActivityText)
        End If
        Return CreateXMLCommand(sCommand, dParams, sSession)
    End Function

    Private Function GetPartitionXML(sSession As String) As XmlDocument
        Dim sCommand As String = "GetPartitions"
        Dim dParams As New Dictionary(Of String, Object)
        Return CreateXMLCommand(sCommand, dParams, sSession)
    End Function

    Private Function GetCardFormatXML(sSession As String) As XmlDocument
        Dim sCommand As String = "GetCardFormats"
        Dim dParams As New Dictionary(Of String, Object)
        Return CreateXMLCommand(sCommand, dParams, sSession)
    End Function

    ''' <summary>
    ''' Paging builders add STARTFROMKEY only for keys above 0, so key 0 asks for the first page.
    ''' </summary>
    Private Function GetPortalXML(sSession As String, iNextKey As Integer) As XmlDocument
        Dim sCommand As String = "GetPortals"
        Dim dParams As New Dictionary(Of String, Object)
        If iNextKey > 0 Then
            dParams.Add("STARTFROMKEY", iNextKey)
        End If
        Return CreateXMLCommand(sCommand, dParams, sSession)
    End Function

    Private Function GetReaderXML(sSession As String, iNextKey As Integer) As XmlDocument
        Dim sCommand As String = "GetReaders"
        Dim dParams As New Dictionary(Of String, Object)
        If iNextKey > 0 Then
            dParams.Add("STARTFROMKEY", iNextKey)
        End If
        Return CreateXMLCommand(sCommand, dParams, sSession)
    End Function

    Private Function GetAccessLevelGroupsXML(sSession As String, iNextKey As Integer) As XmlDocument
        Dim sCommand As String = "GetAccessLevelGroups"
        Dim dParams As New Dictionary(Of String, Object)
        dParams.Add("WANTKEY", "TRUE") '"If WANTKEY is TRUE, the returned result is the NBRECORDKEY, not the ACCESSLEVELGROUPKEY. The default value is FALSE for ACCESSLEVELGROUPKEY."
        If iNextKey > 0 Then
            dParams.Add("STARTFROMKEY", iNextKey)
        End If
        Return CreateXMLCommand(sCommand, dParams, sSession)
    End Function

    Private Function GetAccessLevelsXML(sSession As String, iNextKey As Integer) As XmlDocument
        Dim sCommand As String = "GetAccessLevels"
        Dim dParams As New Dictionary(Of String, Object)
        dParams.Add("WANTKEY", "TRUE")
        If iNextKey > 0 Then
            dParams.Add("STARTFROMKEY", iNextKey)
        End If
        Return CreateXMLCommand(sCommand, dParams, sSession)
    End Function

    Private Function GetAccessLevelXML(sSession As String, iAccessLevelKey As Integer) As XmlDocument
        Dim sCommand As String = "GetAccessLevel"
        Dim dParams As New Dictionary(Of String, Object)
        dParams.Add("ACCESSLEVELKEY", iAccessLevelKey)
        Return CreateXMLCommand(sCommand, dParams, sSession) 'This returns DETAILS response with texts of readers, portals, timesGroups
    End Function

    Private Function GetTimeGroupSpecXML(sSession As String, iNextKey As Integer) As XmlDocument
        Dim sCommand As String = "GetTimeSpecGroups"
        Dim dParams As New Dictionary(Of String, Object)
        If iNextKey > 0 Then
            dParams.Add("STARTFROMKEY", iNextKey)
        End If
        Return CreateXMLCommand(sCommand, dParams, sSession)
    End Function

    Private Function GetTimeSpecXML(sSession As String, iNextKey As Integer) As XmlDocument
        Dim sCommand As String = "GetTimeSpecs"
        Dim dParams As New Dictionary(Of String, Object)
        If iNextKey > 0 Then
            dParams.Add("STARTFROMKEY", iNextKey)
        End If
        Return CreateXMLCommand(sCommand, dParams, sSession)
    End Function

    Private Function GetGroupsReadersXML(sSession As String, iNextKey As Integer) As XmlDocument
        Dim sCommand As String = "GetReaderGroups"
        Dim dParams As New Dictionary(Of String, Object)
        ' Asks for undeleted reader groups only, with WANTKEY FALSE.
        dParams.Add("DELETED", "UNDELETED")
        dParams.Add("WANTKEY", "FALSE")
        If iNextKey > 0 Then
            dParams.Add("STARTFROMKEY", iNextKey)
        End If
        Return CreateXMLCommand(sCommand, dParams, sSession)
    End Function

    Private Function GetAccesslevelGroup(sSession As String, iALGKey As Integer) As XmlDocument
        Dim sCommand As String = "GetAccessLevelGroup"
        Dim dParams As New Dictionary(Of String, Object)
        dParams.Add("ACCESSLEVELGROUPKEY", iALGKey)
        Return CreateXMLCommand(sCommand, dParams, sSession) 'Returns Key and name response. if authenication is being used in s2. The authenticating user must have acces to the AccessLevel.Get
    End Function

    Private Function GetUserXML(sSession As String, iNextKey As String) As XmlDocument
        Dim sCommand As String = "SearchPersonData"
        Dim dParams As New Dictionary(Of String, Object)
        dParams.Add("ALLPARTITIONS", "TRUE")
        dParams.Add("DELETED", "FALSE")
        If iNextKey > 0 Then
            dParams.Add("STARTFROMKEY", iNextKey)
        End If
        Return CreateXMLCommand(sCommand, dParams, sSession)
    End Function

    Private Function GetPartialUserXML(sSession As String, dtLastModificationDate As DateTime, iNextKey As Integer) As XmlDocument
        Dim sCommand As String = "SearchPersonData"
        Dim dParams As New Dictionary(Of String, Object)
        dParams.Add("ALLPARTITIONS", "TRUE")
        dParams.Add("DELETED", "FALSE")
        ' OLDESTLASTMOD has minute precision, e.g. 14:05:59 is sent as 14:05, so persons changed
        ' earlier in that minute are fetched again.
        dParams.Add("OLDESTLASTMOD", dtLastModificationDate.ToString("yyyy-MM-dd HH:mm"))
        If iNextKey > 0 Then
            dParams.Add("STARTFROMKEY", iNextKey)
        End If
        Return CreateXMLCommand(sCommand, dParams, sSession)
    End Function

    ''' <summary>
    ''' Used by the per-partition user sync, which switches partitions before each call;
    ''' ALLPARTITIONS is FALSE here.
    ''' </summary>
    Private Function GetUserPartitionSpecific(sSession As String, iNextKey As String) As XmlDocument
        Dim sCommand As String = "SearchPersonData"
        Dim dParams As New Dictionary(Of String, Object)
        dParams.Add("ALLPARTITIONS", "FALSE")
        dParams.Add("DELETED", "FALSE")
        If iNextKey > 0 Then
            dParams.Add("STARTFROMKEY", iNextKey)
        End If
        Return CreateXMLCommand(sCommand, dParams, sSession)
    End Function

    ''' <summary>
    ''' Same query as the partial person search but with DELETED TRUE, feeding the partial-run
    ''' removals.
    ''' </summary>
    Private Function GetPartialDeletedUsersPartitionSpecific(sSession As String, dtLastModificationDate As DateTime, iNextKey As Integer) As XmlDocument
        Dim sCommand As String = "SearchPersonData"
        Dim dParams As New Dictionary(Of String, Object)
        dParams.Add("ALLPARTITIONS", "FALSE")
        dParams.Add("DELETED", "TRUE")
        dParams.Add("OLDESTLASTMOD", dtLastModificationDate.ToString("yyyy-MM-dd HH:mm"))
        If iNextKey > 0 Then
            dParams.Add("STARTFROMKEY", iNextKey)
        End If
        Return CreateXMLCommand(sCommand, dParams, sSession)
    End Function

    Private Function GetPartialUserPartitionSpecific(sSession As String, dtLastModificationDate As DateTime, iNextKey As Integer) As XmlDocument
        Dim sCommand As String = "SearchPersonData"
        Dim dParams As New Dictionary(Of String, Object)
        dParams.Add("ALLPARTITIONS", "FALSE")
        dParams.Add("DELETED", "FALSE")
        dParams.Add("OLDESTLASTMOD", dtLastModificationDate.ToString("yyyy-MM-dd HH:mm"))
        If iNextKey > 0 Then
            dParams.Add("STARTFROMKEY", iNextKey)
        End If
        Return CreateXMLCommand(sCommand, dParams, sSession)
    End Function

    Private Function GetPictureXML(sSession As String, sExternalID As String) As XmlDocument
        Dim sCommand As String = "GetPicture"
        Dim dParams As New Dictionary(Of String, Object)
        dParams.Add("PERSONID", sExternalID)
        Return CreateXMLCommand(sCommand, dParams, sSession)
    End Function

    Private Function GetActivitiesXML(sSession As String, iNextKey As Integer) As XmlDocument
        Dim sCommand As String = "GetAccessHistory"
        Dim dParams As New Dictionary(Of String, Object)
        ' AFTERLOGID is the stored log pointer and OLDESTDTTM is one day before now in local time,
        ' so older history is never requested.
        dParams.Add("AFTERLOGID", iNextKey)
        dParams.Add("OLDESTDTTM", Now.AddDays(-1).ToString("yyyy-MM-dd HH:mm"))
        Return CreateXMLCommand(sCommand, dParams, sSession)
    End Function

    Private Function GetEventDescriptionsXML(sSession As String) As XmlDocument
        Dim sCommand As String = "ListEvents"
        Return CreateXMLCommand(sCommand, Nothing, sSession, False)
    End Function

    ''' <summary>
    ''' Sends one nested ACCESSLEVELS parameter built from a KeyValuePair, the case
    ''' CreateAndAppendChildElement nests.
    ''' </summary>
    Private Function GetAddPersonXML(sSession As String, sLastname As String, sFirst As String, sPic As String) As XmlDocument
        Dim sCommand As String = "AddPerson"
        Dim dParams As New Dictionary(Of String, Object)
        Dim dHash As New KeyValuePair(Of String, Object)("ACCESSLEVEL", "All Reader Access")
        dParams.Add("LASTNAME", sLastname)
        dParams.Add("FIRSTNAME", sFirst)
        dParams.Add("ACCESSLEVELS", dHash)
        dParams.Add("PICTURE", sPic)
        Return CreateXMLCommand(sCommand, dParams, sSession)

    End Function

    ''' <summary>
    ''' Uses a fixed card format name and sends the badge number as both hot stamp and encoded
    ''' number.
    ''' </summary>
    Private Function GetAddCredentialXML(sSession As String, sPersonID As String, iBadgeID As Integer) As XmlDocument
        Dim sCommand As String = "AddCredential"
        Dim dParams As New Dictionary(Of String, Object)
        dParams.Add("PERSONID", sPersonID)
        dParams.Add("CARDFORMAT", "My Format")
        dParams.Add("HOTSTAMP", iBadgeID.ToString)
        dParams.Add("ENCODEDNUM", iBadgeID.ToString)
        Return CreateXMLCommand(sCommand, dParams, sSession)
    End Function

    Private Function GetRemoveUserXML(sSession As String, sPersonID As String) As XmlDocument
        Dim sCommand As String = "RemovePerson"
        Dim dParams As New Dictionary(Of String, Object)
        dParams.Add("PERSONID", sPersonID)
        Return CreateXMLCommand(sCommand, dParams, sSession)
    End Function
#End Region

#Region "XML Mapping Functions"
    ''' <summary>
    ''' List overload maps a bare reader without a portal key.
    ''' </summary>
    Private Function S2MapReader(xmlEl As XmlElement) As List(Of BaseData)
        Dim lRet As New List(Of BaseData)
        If xmlEl IsNot Nothing Then
            Dim r As New ReaderData
            r.external_id = xmlEl("READERKEY").InnerText
            r.name = xmlEl("NAME").InnerText
            lRet.Add(r)
        End If
        Return lRet
    End Function

    ''' <summary>
    ''' The portal key is stored in the reader's external_data; AddActivity reads it back as the
    ''' entry or exit portal.
    ''' </summary>
    Private Function S2MapReader(xmlEl As XmlElement, iPortalKey As Integer) As BaseData
        Dim r As ReaderData = Nothing
        If xmlEl IsNot Nothing Then
            r = New ReaderData
            r.external_id = xmlEl("READERKEY").InnerText
            r.name = xmlEl("NAME").InnerText
            r.external_data = iPortalKey
        End If
        Return r
    End Function

    ''' <summary>
    ''' Maps a portal to a door tagged with its partition; reader ids are looked up in the readers
    ''' table, and the zones of an existing door with the same external id are copied in, so a
    ''' re-sync keeps them.
    ''' </summary>
    Private Function S2MapDoor(xmlEL As XmlElement, conn As Data.Common.DbConnection, sPartitionID As String) As BaseData
        Dim d As DoorData = Nothing
        If xmlEL IsNot Nothing Then
            d = New DoorData
            d.name = xmlEL("NAME").InnerText
            d.external_id = xmlEL("PORTALKEY").InnerText
            d.external_data = sPartitionID
            Dim xmlElementReaders As XmlNodeList = xmlEL.GetElementsByTagName("READER")
            If xmlElementReaders IsNot Nothing AndAlso xmlElementReaders.Count > 0 Then
                For Each xmlElRdr As XmlElement In xmlElementReaders
                    If xmlElRdr("PORTALORDER").InnerText = "1" Then
                        d.external_entry_reader_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & xmlElRdr("READERKEY").InnerText, "readers", "external_id", 1, False, conn, Nothing, False)
                    Else
                        d.external_exit_reader_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & xmlElRdr("READERKEY").InnerText, "readers", "external_id", 1, False, conn, Nothing, False)
                    End If
                Next
            End If

            Dim sSQL3 As String = "SELECT zone_1_id, zone_2_id FROM doors WHERE deleted_at IS NULL AND external_id = '" & Replace(GetExternalIDPrefix() & d.external_id, "'", "''") & "'"
            Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSQL3, conn, Nothing, "")
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                d.zone_1_id = NullToInteger(dt.Rows(0)("zone_1_id"), -1)
                d.zone_2_id = NullToInteger(dt.Rows(0)("zone_2_id"), -1)
            End If
        End If
        Return d
    End Function

    ''' <summary>
    ''' One record per DETAILS row, with the level key as external_id. A READERGROUPKEY wins over a
    ''' READERKEY, giving "GROUP:key" or "READER:key", and TIMESPECGROUPKEY goes to external_data_2.
    ''' Rows with neither give nothing, and a missing child element is logged and also gives
    ''' nothing.
    ''' </summary>
    Private Function S2MapGroup(xmlEl As XmlElement, iExternalGroupID As Integer) As List(Of BaseData)    'Adds groups for readers and readergroups
        Dim lRet As New List(Of BaseData)
        Try
            If xmlEl IsNot Nothing Then
                If xmlEl("READERGROUPKEY") IsNot Nothing Then
                    Dim g As New GroupData
                    g.external_id = iExternalGroupID
                    g.name = xmlEl("ACCESSLEVELNAME").InnerText
                    g.external_data = "GROUP:" & xmlEl("READERGROUPKEY").InnerText
                    g.external_data_2 = xmlEl("TIMESPECGROUPKEY").InnerText
                    lRet.Add(g)
                ElseIf xmlEl("READERKEY") IsNot Nothing Then
                    Dim g As New GroupData
                    g.external_id = iExternalGroupID
                    g.name = xmlEl("ACCESSLEVELNAME").InnerText
                    g.external_data = "READER:" & xmlEl("READERKEY").InnerText
                    g.external_data_2 = xmlEl("TIMESPECGROUPKEY").InnerText
                    lRet.Add(g)
                End If
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Failed to Map Group: " & GetExceptionText(ex), Logging.LOG_TYPE.ERROR)
        End Try
        Return lRet
    End Function

    ''' <summary>
    ''' Access level groups get "ALG:" before their key and the partition in external_data_2, the
    ''' two things UpdateAccessLevelGroupsReaders filters on.
    ''' </summary>
    Private Function S2MapAccessLevelGroup(xmlEl As XmlElement, sPartitionID As String) As List(Of BaseData)
        Dim lRet As New List(Of BaseData)
        Try
            If xmlEl IsNot Nothing Then
                If xmlEl("KEY") IsNot Nothing Then
                    Dim g As New GroupData
                    g.external_id = "ALG:" & xmlEl("KEY").InnerText
                    g.name = xmlEl("NAME").InnerText
                    g.external_data_2 = sPartitionID
                    lRet.Add(g)
                End If
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Failed to Map Group: " & GetExceptionText(ex), Logging.LOG_TYPE.ERROR)
        End Try
        Return lRet
    End Function

    Private Function S2MapTimeZone(xmlEl As XmlElement) As List(Of BaseData)
        Dim lRet As New List(Of BaseData)
        If xmlEl IsNot Nothing Then
            Dim tz As New TimezoneData
            tz.external_id = xmlEl("TIMESPECGROUPKEY").InnerText
            tz.name = xmlEl("NAME").InnerText
            ' Spec keys are joined with commas, e.g. 3 and 4 give "3,4"; a group with none gets an
            ' empty list.
            Dim nlTimezones As XmlNodeList = xmlEl.GetElementsByTagName("TIMESPECKEY")
            Dim sInternalIntervals As String = ""
            If nlTimezones IsNot Nothing AndAlso nlTimezones.Count > 0 Then
                For Each el As XmlElement In nlTimezones
                    sInternalIntervals &= el.InnerText & ","
                Next
            End If
            sInternalIntervals = sInternalIntervals.Trim(",")
            tz.external_data = sInternalIntervals
            lRet.Add(tz)
        End If
        Return lRet
    End Function

    ''' <summary>
    ''' Maps one time spec to a "TS_" timezone plus an interval returned through tzi; the prefix
    ''' keeps single-spec timezones apart from group timezones, whose ids are bare keys.
    ''' </summary>
    Private Function S2MapTimeZoneFromTimeSpec(xmlEl As XmlElement, ByRef tzi As TimezoneIntervalData) As BaseData
        Dim tz As TimezoneData = Nothing
        If xmlEl IsNot Nothing Then
            tz = New TimezoneData
            tz.external_id = "TS_" & xmlEl("TIMESPECKEY").InnerText
            tz.name = xmlEl("NAME").InnerText
            tz.external_data = tz.external_id

            tzi = New TimezoneIntervalData
            S2MapInternalIntervalData(xmlEl, tzi)
            tzi.external_id = xmlEl("TIMESPECKEY").InnerText
            ' The dependency ties the interval's timezone_id to this timezone record.
            Dim dep As New BaseDataDependency("timezone_id", tzi, "")
            tz.lstDependencies.Add(dep)
        End If
        Return tz
    End Function

    ''' <summary>
    ''' Copies times and weekday flags; empty times leave the defaults. Convert.ToBoolean accepts
    ''' only "True" or "False" text in any case, so other values such as "1" throw to the caller.
    ''' </summary>
    Private Sub S2MapInternalIntervalData(xmlEl As XmlElement, ByRef tzData As TimezoneIntervalData)
        Dim sStart As String = xmlEl("STARTTIME").InnerText
        Dim sEnd As String = xmlEl("ENDTIME").InnerText
        If Not String.IsNullOrEmpty(sStart) Then
            tzData.start_time = Convert.ToDateTime(sStart)
        End If
        If Not String.IsNullOrEmpty(sEnd) Then
            tzData.end_time = Convert.ToDateTime(sEnd)
        End If
        tzData.monday = Convert.ToBoolean(xmlEl("MONDAY").InnerText)
        tzData.tuesday = Convert.ToBoolean(xmlEl("TUESDAY").InnerText)
        tzData.wednesday = Convert.ToBoolean(xmlEl("WEDNESDAY").InnerText)
        tzData.thursday = Convert.ToBoolean(xmlEl("THURSDAY").InnerText)
        tzData.friday = Convert.ToBoolean(xmlEl("FRIDAY").InnerText)
        tzData.saturday = Convert.ToBoolean(xmlEl("SATURDAY").InnerText)
        tzData.sunday = Convert.ToBoolean(xmlEl("SUNDAY").InnerText)
    End Sub

    ''' <summary>
    ''' Interval of a group timezone, with external id "spec_group", e.g. "3_7"; timezone_id is
    ''' looked up from the prefixed group key in the timezones table.
    ''' </summary>
    Private Function S2MapTimeZoneInterval(xmlEl As XmlElement, sExternalGroupID As String, conn As DbConnection) As BaseData
        Dim tz As TimezoneIntervalData = Nothing
        If xmlEl IsNot Nothing Then
            tz = New TimezoneIntervalData
            tz.external_id = xmlEl("TIMESPECKEY").InnerText & "_" & sExternalGroupID
            S2MapInternalIntervalData(xmlEl, tz)
            tz.timezone_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & sExternalGroupID, "timezones", "external_id", 1, False, Nothing, Nothing, False)
        End If
        Return tz
    End Function

    ''' <summary>
    ''' Finds the groups rows that reference this reader group through external_data "GROUP:key"
    ''' and, for each row, makes one link per READER child.
    ''' </summary>
    Private Function S2MapGroupsReaders(xmlEL As XmlElement, conn As Data.Common.DbConnection, htReaders As Hashtable, htTimezones As Hashtable) As List(Of BaseData)
        Dim sErr As String = ""
        Dim lret As New List(Of BaseData)
        If xmlEL IsNot Nothing Then
            Dim sGroupKey As String = xmlEL("READERGROUPKEY").InnerText
            Dim sESExtGroup As String = "GROUP:" & sGroupKey
            Dim sSQL As String = "SELECT id,name, external_data_2 FROM groups WHERE deleted_at IS NULL AND external_data = '" & Replace(sESExtGroup, "'", "''") & "'"
            Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSQL, conn, Nothing, sErr)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each r As DataRow In dt.Rows
                    Dim iParentGroup As Integer = NullToInteger(r("id"), -1)
                    ' The timezone comes from the row's time spec group key, falling back to the
                    ' "TS_" key; only a positive id is set on the link.
                    Dim iRPartitionTimezone As Integer = NullToInteger(htTimezones("TS_" & NullToString(r("external_data_2"), "")), -1)
                    Dim iTimezone As Integer = NullToInteger(htTimezones(NullToString(r("external_data_2"), "")), -1)
                    If iTimezone < 0 Then
                        iTimezone = iRPartitionTimezone
                    End If
                    Dim xmlCardReaders As XmlNodeList = xmlEL.GetElementsByTagName("READER")
                    If xmlCardReaders IsNot Nothing AndAlso xmlCardReaders.Count > 0 Then
                        For Each xmlReader As XmlElement In xmlCardReaders
                            Dim gr As New GroupReaderData
                            Dim sReaderKey As String = xmlReader("READERKEY").InnerText
                            gr.external_data = sGroupKey
                            ' The external id is group id, "GROUP:key" and reader key, e.g.
                            ' "5_GROUP:8_11"; an unknown reader gets -1.
                            gr.external_id = iParentGroup & "_" & sESExtGroup & "_" & sReaderKey
                            gr.group_id = iParentGroup
                            If iTimezone > 0 Then
                                gr.timezone_id = iTimezone
                            End If
                            gr.reader_id = NullToInteger(htReaders(sReaderKey), -1)
                            lret.Add(gr)
                        Next
                    End If

                Next

            End If
        End If
        Return lret
    End Function

    ''' <summary>
    ''' Maps a person; the picture path goes to external_data and the partition to external_data_2,
    ''' which UpdateSingleTable reads back. Expiry and activation dates are converted to UTC.
    ''' CONTACTPHONE, CONTACTEMAIL and the name elements must exist or this throws.
    ''' </summary>
    Private Function S2MapUser(xmlEl As XmlElement, sPartitionID As String) As UserData
        Dim u As UserData = Nothing
        If xmlEl IsNot Nothing Then
            u = New UserData
            u.external_id = xmlEl("PERSONID").InnerText
            u.external_data = xmlEl("PICTUREURL").InnerText
            u.external_data_2 = sPartitionID
            u.first_name = xmlEl("FIRSTNAME").InnerText
            u.last_name = xmlEl("LASTNAME").InnerText
            u.telephone = xmlEl("CONTACTPHONE").InnerText
            u.email = xmlEl("CONTACTEMAIL").InnerText
            If xmlEl("EXPDATE") IsNot Nothing AndAlso Not String.IsNullOrEmpty(xmlEl("EXPDATE").InnerText) Then
                u.end_date = Convert.ToDateTime(xmlEl("EXPDATE").InnerText).ToUniversalTime
            End If
            If xmlEl("ACTDATE") IsNot Nothing AndAlso Not String.IsNullOrEmpty(xmlEl("ACTDATE").InnerText) Then
                u.start_date = Convert.ToDateTime(xmlEl("ACTDATE").InnerText).ToUniversalTime
            End If

            Dim hsh As New Hashtable
            Dim sCurrentCustomField As String = ""

            Try
                ' Custom fields: targets containing "(UDF" go into htCustomFields under the parsed
                ' number, others set the named property on the user. An element missing from the
                ' person throws; the loop then stops with an error log, keeping the fields set so
                ' far.
                If customUserFields IsNot Nothing AndAlso customUserFields.Count > 0 Then
                    For Each key In customUserFields.Keys
                        sCurrentCustomField = CStr(key)
                        Dim sCurrentCustomDB As String = CStr(customUserFields(key))
                        If Not String.IsNullOrEmpty(sCurrentCustomField) Then
                            If Not String.IsNullOrEmpty(sCurrentCustomDB) Then
                                If sCurrentCustomDB.Contains("(UDF") Then
                                    Dim index = cBaseDataManager.ParseUDFText(sCurrentCustomDB)
                                    If Not String.IsNullOrEmpty(index) Then
                                        Dim customNumber As Integer = -1
                                        Integer.TryParse(index, customNumber)
                                        If Not String.IsNullOrEmpty(xmlEl(sCurrentCustomField).InnerText) Then
                                            hsh(customNumber) = xmlEl(sCurrentCustomField).InnerText
                                        End If
                                    End If
                                Else
                                    If Not String.IsNullOrEmpty(xmlEl(sCurrentCustomField).InnerText) Then
                                        Dim data As String = xmlEl(sCurrentCustomField).InnerText
                                        If Not String.IsNullOrEmpty(data) Then
                                            SetUserCustomField(GetType(UserData), u, sCurrentCustomDB, data)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
                RaiseLoggedEvent("Failed to set Custom field for user: " & CType(u.id, String) & ". " & sCurrentCustomField & " field may not exist. Please Check AMAG database view columns to verify that field exists", Logging.LOG_TYPE.ERROR)
            End Try
            u.htCustomFields = hsh
        End If
        Return u
    End Function

    ''' <summary>
    ''' Maps one card: HOTSTAMP as external id, ENCODEDNUM as number, CARDFORMAT in external_data,
    ''' the person's PIN, the facility code of that format, expiry in UTC and the local user id. A
    ''' disabled card gets its CARDSTATUS text as the invalid value.
    ''' </summary>
    Private Function S2MapBadge(xmlBadge As XmlElement, sExternalUserID As String, sUserPIN As String, conn As DbConnection) As BadgeData
        Dim b As BadgeData = Nothing
        If xmlBadge IsNot Nothing Then
            b = New BadgeData
            b.external_id = xmlBadge("HOTSTAMP").InnerText
            b.badge_no = xmlBadge("ENCODEDNUM").InnerText

            'We need to add in the format here which is divergent for lookup purposes in the DB.
            b.external_data = xmlBadge("CARDFORMAT").InnerText 'We store the Card Format type here to map the Facility code.

            b.pin = sUserPIN
            If m_bAddFormatsToBadgeIDs Then 'If this is turned on, we need to concat the formats on the back of the badge ID or risk dupes.
                ' e.g. hot stamp 1234 with format FormatA gives "1234_FormatA".
                b.external_id &= "_" & b.external_data
            End If

            Try
                ' A format missing from the table leaves the facility code unset, and any
                ' conversion error here is swallowed.
                If m_htCardFormats.ContainsKey(b.external_data) Then
                    Dim kvp As KeyValuePair(Of String, Integer) = m_htCardFormats(b.external_data)
                    b.facility_code = kvp.Key
                End If
            Catch
            End Try

            If Not String.IsNullOrEmpty(xmlBadge("CARDEXPDATE").InnerText) Then
                b.expiration_date = Convert.ToDateTime(xmlBadge("CARDEXPDATE").InnerText).ToUniversalTime
            End If
            b.user_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & sExternalUserID, "users", "external_id", 1, False, conn, Nothing, False)
            If (xmlBadge("DISABLED").InnerText = "1") Then
                b.invalid = xmlBadge("CARDSTATUS").InnerText
            End If
        End If
        Return b
    End Function

    ''' <summary>
    ''' Maps a membership: the local user id by prefixed person id and the group id from htGroups by
    ''' level name, with external id "group_person" and the person id in external_data for partial
    ''' removal.
    ''' </summary>
    Private Function S2MapGroupUsers(xmlGroupUser As XmlElement, sExternalUserID As String, conn As DbConnection, htGroups As Hashtable) As GroupUserData
        Dim gu As GroupUserData = Nothing
        If xmlGroupUser IsNot Nothing Then
            gu = New GroupUserData
            gu.user_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & sExternalUserID, "users", "external_id", 1, False, conn, Nothing, False)
            gu.group_id = htGroups(xmlGroupUser.InnerText)
            gu.external_id = gu.group_id & "_" & sExternalUserID
            gu.external_data = sExternalUserID
        End If
        Return gu
    End Function

    Private Function S2MapPicture(xmlPicture As XmlElement, sExternalUserId As String) As PictureData
        Dim pic As PictureData = Nothing
        If xmlPicture IsNot Nothing Then
            pic = New PictureData
            pic.external_id = sExternalUserId
            pic.employee_no = sExternalUserId
            pic.picture = Convert.FromBase64String(xmlPicture.InnerText)
        End If
        Return pic
    End Function

    ''' <summary>
    ''' String overload: invalid base64 is logged and gives Nothing, and an empty string gives
    ''' Nothing without a log.
    ''' </summary>
    Private Function S2MapPicture(sPic As String, sExternalUserId As String) As PictureData
        Dim pic As PictureData = Nothing
        If sPic.Length > 0 Then
            Try
                pic = New PictureData
                pic.external_id = sExternalUserId
                pic.employee_no = sExternalUserId
                pic.picture = Convert.FromBase64String(sPic)
            Catch ex As Exception
                RaiseLoggedEvent("Failed to save image to database: " & ex.Message & vbNewLine &
                                 "S2 User ID- " & sExternalUserId & vbNewLine &
                                 "Picture data- " & sPic, Logging.LOG_TYPE.ERROR)
                pic = Nothing
            End Try
        End If
        Return pic
    End Function

    ''' <summary>
    ''' Maps an access history row to an activity: granted only for TYPE VALID_ACCESS, the user from
    ''' the prefixed person id, and door, reader and zones from the door whose entry or exit reader
    ''' has this reader key. iLastLogID is set before the zone check, so a discarded row still moves
    ''' the pointer.
    ''' </summary>
    Private Function S2MapActivityData(xmlActivity As XmlElement, conn As DbConnection, ByRef iLastLogID As Integer) As BadgeActivityData
        Dim ad As BadgeActivityData = Nothing
        Dim sErr As String = ""
        If xmlActivity IsNot Nothing Then
            ad = New BadgeActivityData
            ad.external_id = xmlActivity("LOGID").InnerText
            ad.timestamp = DateTime.SpecifyKind(NullToDate(xmlActivity("DTTM").InnerText).ToUniversalTime(), DateTimeKind.Unspecified) 'It is already coming in as UTC time, Do not convert.  Fix for handling the XPE timestamp which is entered as a DateTime type making is type set with timezone offset as local timezone set on DB server.  This thus coverts it to UTC which we store.  Fixing this for solving a double hour offset.
            ad.entry_granted = NullToInteger(xmlActivity("TYPE").InnerText, -1) = TYPE.VALID_ACCESS
            ad.user_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & xmlActivity("PERSONID").InnerText, "users", "external_id", -1, False, conn, Nothing, False)
            Dim sSQL As String = "SELECT id, first_name, last_name FROM users WHERE external_id = '" & Replace(GetExternalIDPrefix() & xmlActivity("PERSONID").InnerText, "'", "''") & "' AND deleted_at IS NULL"
            Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSQL, conn, Nothing, sErr)
            ' The user id found by this query replaces the one from GetIDFromField; no row gives
            ' -1 and "Unknown User".
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    ad.user_id = NullToInteger(dt.Rows(0)("id"), -1)
                    ad.user_name = NullToString(dt.Rows(0)("first_name"), "") & " " & NullToString(dt.Rows(0)("last_name"), "")
                Else
                    ad.user_id = -1
                    ad.user_name = "Unknown User"
                End If
            End If

            Dim sExternalReader As String = GetExternalIDPrefix() & NullToString(xmlActivity("READERKEY").InnerText, "")
            Dim sDoorSQL As String = "SELECT d.id, d.zone_1_id, d.zone_2_id, d.external_entry_reader_id, d.external_exit_reader_id, rExit.external_id as exit_external, rEntry.external_id as entry_external FROM doors d LEFT JOIN readers rExit ON d.external_exit_reader_id = rExit.id LEFT JOIN readers rEntry ON d.external_entry_reader_id = rEntry.id WHERE (rExit.external_id = '" & Replace(sExternalReader, "'", "''") & "' OR rEntry.external_id = '" & Replace(sExternalReader, "'", "''") & "')"
            Dim dtDoor As DataTable = g_dbConn.GetDataTableBySQL(sDoorSQL, conn, Nothing, sErr)
            If dtDoor IsNot Nothing AndAlso dtDoor.Rows.Count > 0 Then
                ' An exit reader means a move from zone_2 to zone_1, an entry reader from zone_1
                ' to zone_2; only the first door row is used.
                If NullToString(dtDoor.Rows(0)("exit_external"), "") = sExternalReader Then
                    ad.zone_end_id = CType(dtDoor.Rows(0)("zone_1_id"), Integer)
                    ad.zone_start_id = CType(dtDoor.Rows(0)("zone_2_id"), Integer)
                    ad.reader_id = CType(dtDoor.Rows(0)("external_exit_reader_id"), Integer)
                    ad.door_id = CType(dtDoor.Rows(0)("id"), Integer)
                ElseIf NullToString(dtDoor.Rows(0)("entry_external"), "") = sExternalReader Then
                    ad.zone_start_id = CType(dtDoor.Rows(0)("zone_1_id"), Integer)
                    ad.zone_end_id = CType(dtDoor.Rows(0)("zone_2_id"), Integer)
                    ad.reader_id = CType(dtDoor.Rows(0)("external_entry_reader_id"), Integer)
                    ad.door_id = CType(dtDoor.Rows(0)("id"), Integer)
                End If
            End If

            Integer.TryParse(xmlActivity("LOGID").InnerText, iLastLogID)
            If ad.zone_end_id < 1 Then
                RaiseLoggedEvent("Event id " & iLastLogID & " thrown out.  End zone not mapped", Logging.LOG_TYPE.VERBOSE)
                Return Nothing
            End If
        End If
        Return ad
    End Function

    ''' <summary>
    ''' Maps an access row to the person's current zone. The log pointer is set first, so denied and
    ''' unmapped rows still advance it; only VALID_ACCESS rows at a known door give a record.
    ''' </summary>
    Private Function S2MapUserLastZone(xmlActivity As XmlElement, conn As DbConnection, ByRef iLastLogID As Integer) As UserLastZoneData
        Dim ad As UserLastZoneData = Nothing
        Dim sErr As String = ""
        If xmlActivity IsNot Nothing Then
            'MUST BE IN LOCAL TIME ON S2
            ad = New UserLastZoneData
            ad.external_id = xmlActivity("PERSONID").InnerText
            Dim dtTimeStamp As DateTime = DateTime.SpecifyKind(NullToDate(xmlActivity("DTTM").InnerText).ToUniversalTime(), DateTimeKind.Unspecified) 'It is already coming in as UTC time, Do not convert.  Fix for handling the XPE timestamp which is entered as a DateTime type making is type set with timezone offset as local timezone set on DB server.  This thus coverts it to UTC which we store.  Fixing this for solving a double hour offset.
            ad.current_zone_timestamp = dtTimeStamp
            ad.last_seen_timestamp = dtTimeStamp ' We are eliminating OLD other been seen in DM. This will allow us to assume that last seen is the last zone change from this service. This is just a sceneto show the currently seen as also determined by other activities.  
            Integer.TryParse(xmlActivity("LOGID").InnerText, iLastLogID)

            If NullToInteger(xmlActivity("TYPE").InnerText, -1) <> TYPE.VALID_ACCESS Then
                Return Nothing
            End If
            ad.current_zone_id = -1
            Dim sExternalReader As String = GetExternalIDPrefix() & NullToString(xmlActivity("READERKEY").InnerText, "")
            Dim sDoorSQL As String = "SELECT d.id, d.zone_1_id, d.zone_2_id, d.external_entry_reader_id, d.external_exit_reader_id, rExit.external_id as exit_external, rEntry.external_id as entry_external FROM doors d LEFT JOIN readers rExit ON d.external_exit_reader_id = rExit.id LEFT JOIN readers rEntry ON d.external_entry_reader_id = rEntry.id WHERE (rExit.external_id = '" & Replace(sExternalReader, "'", "''") & "' OR rEntry.external_id = '" & Replace(sExternalReader, "'", "''") & "')"
            Dim dtDoor As DataTable = g_dbConn.GetDataTableBySQL(sDoorSQL, conn, Nothing, sErr)
            If dtDoor IsNot Nothing AndAlso dtDoor.Rows.Count > 0 Then
                If NullToString(dtDoor.Rows(0)("exit_external"), "") = sExternalReader Then
                    ' An exit reader puts the person in zone_1 and an entry reader in zone_2,
                    ' matching the activity mapper.
                    ad.current_zone_id = CType(dtDoor.Rows(0)("zone_1_id"), Integer)
                    ad.last_seen_reader_id = CType(dtDoor.Rows(0)("external_exit_reader_id"), Integer)
                ElseIf NullToString(dtDoor.Rows(0)("entry_external"), "") = sExternalReader Then
                    ad.current_zone_id = CType(dtDoor.Rows(0)("zone_2_id"), Integer)
                    ad.last_seen_reader_id = CType(dtDoor.Rows(0)("external_entry_reader_id"), Integer)
                End If
            End If
            If ad.current_zone_id < 1 Then
                RaiseLoggedEvent("Event id " & iLastLogID & " thrown out.  End zone not mapped", Logging.LOG_TYPE.VERBOSE)
                Return Nothing
            End If
        End If
        Return ad
    End Function

    ''' <summary>
    ''' Parses "name::facility::bits" entries joined by "||", e.g. "FormatA::12::26||FormatB::::37"
    ''' gives FormatA with ("12", 26) and FormatB with ("", 37). Entries that lack a part, have
    ''' non-numeric bits or repeat a name are skipped silently.
    ''' </summary>
    Private Sub fillFormatCodes(sCardFormats As String)
        ' split by || first
        ' split by :: again

        m_htCardFormats.Clear()
        If Not String.IsNullOrEmpty(sCardFormats) Then
            Dim saCardFormats As String() = Split(sCardFormats, "||")
            For Each s As String In saCardFormats
                Try
                    m_htCardFormats.Add(Split(s, "::")(0), New KeyValuePair(Of String, Integer)(Split(s, "::")(1), Split(s, "::")(2)))
                Catch ex As Exception

                End Try
            Next
        End If
    End Sub

#End Region

#Region "S2 Freedom REST"
    ''' <summary>
    ''' Fetches a random value from the board and builds "r=", a local random number, "&amp;random="
    ''' and the board's value; returns an empty string when the fetch failed, which PostWiegand
    ''' reports as TIMEOUT_ERROR.
    ''' </summary>
    Private Function GetRandomNumberString(sFreedomIP As String, iFreedomPort As Integer, Optional ByRef sResponse As String = "") As String
        Dim oRand As New Random()
        Dim sRnd As String = ""
        ' note that we are getting the random number from the same freedomcard/panel we plan to send a command to afterwards
        If Not GetRandomNumber(sFreedomIP, iFreedomPort, sRnd) Then
            Return ""
        End If
        sRnd = "r=" & oRand.Next(1, Int32.MaxValue).ToString & "&random=" & sRnd
        Return sRnd
    End Function

    ''' <summary>
    ''' GETs /random from the board; a reply containing "Error" sets "0" and returns False, and an
    ''' exception is logged and leaves sRandomNumber untouched.
    ''' </summary>
    Public Function GetRandomNumber(sFreedomIP As String, iFreedomPort As Integer, ByRef sRandomNumber As String) As Boolean
        Dim bReturn As Boolean = False
        Dim vBuf As String = ""

        Try
            ' pull a random number from the remote Freedom Controller
            vBuf = HTTPGetRelative("/random", sFreedomIP, iFreedomPort, m_iPostWiegandTimeout)
            ' we expect a response like: 'abcdefdf
            '  (no 'r=' of 'random=' ... JUST THE RANDOM BYTES)
            RaiseLoggedEvent("Response: " & vBuf, Logging.LOG_TYPE.DATABASE)
            If InStr(vBuf, "Error") > 0 Then
                sRandomNumber = "0"
            Else
                ' response is fine, return it
                sRandomNumber = vBuf
                bReturn = True
            End If
        Catch ex As Exception
            ' RES 13651 - This appears to be where the connection error occurs (pulling from om the Freedom wiegand controller after a 
            ' valid initialization.
            ' Note: One exception is "The operation has timed out" If so, we need to let it go with a failure. Exhibits behavior of unattained end event. or rouge badge #.

            ' handle some basic error messages, just so we can pass that info up to the user at the DM level
            RaiseLoggedEvent("Exception: " & ex.Message, Logging.LOG_TYPE.DATABASE)

        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Sends one Wiegand code: fetch a fresh random value, append direction and hex data, encrypt
    ''' the whole string with the board key, and post "auth=" followed by the cipher text to
    ''' /send_wiegand. The reply is classified by case-sensitive substring in this order: "timeout",
    ''' "error", "badge=,", else SUCCESS.
    ''' </summary>
    Public Function PostWiegand(ByRef sResponse As String, sFreedomKey As String, sFreedomIP As String, iFreedomPort As Integer, sDirection As String, sHexData As String) As Integer
        Dim iResp As Integer = -1
        ' expects:
        '      r=<random number>&direction=entry&wiegand=8 bytes hex, 40 H 12 3 1 a d 90
        ' Updated wiegand length to 10 bytes.
        ' we have to refresh the random number on the remote controller immediately before we pass a wiegand
        Dim sEncrypted As String
        Dim sPostData As String = GetRandomNumberString(sFreedomIP, iFreedomPort)
        If sPostData = "" Then
            sResponse = "Failed to get random number."
            iResp = FreedomResponse.TIMEOUT_ERROR
            'return with an error result applied to the unencrypted xmldoc
            Return iResp
        End If

        ' add direction to the unencrypted postData
        sPostData &= "&direction=" & sDirection ' entry or exit
        ' note: we are passing the raw 10 byte hex wiegand code through the HTTP post so no need to encrypt it
        sPostData &= "&wiegand=" & sHexData

        'Encrypt final string result
        sEncrypted = EncryptDataString(sPostData, sFreedomKey)
        If sEncrypted = "" Then
            sResponse = "Failed to encrypt data."
            RaiseLoggedEvent(sResponse, Logging.LOG_TYPE.DATABASE)
            iResp = FreedomResponse.ENCRYPTION_ERROR
            Return iResp
        End If
        RaiseLoggedEvent("Decrypted: " & DecryptDataString(sEncrypted, sFreedomKey), Logging.LOG_TYPE.DATABASE)

        ' prefix the encrypted string with 'auth', which the remote device uses to known it is an encrypted string
        RaiseLoggedEvent("Encrypted Wiegand data:" & vbNewLine & sEncrypted, Logging.LOG_TYPE.DATABASE)

        sPostData = "auth=" & sEncrypted

        Dim sErr As String = ""
        sResponse = HTTPPostRelative("/send_wiegand", sPostData, sFreedomIP, iFreedomPort, m_iPostWiegandTimeout, sErr)
        ' parse external wiegand, relay, or other keywords from the response. Doesn't need to be distinct
        If Regex.Matches(sResponse, "timeout").Count > 0 Then
            iResp = FreedomResponse.TIMEOUT_ERROR
        ElseIf Regex.Matches(sResponse, "error").Count > 0 Then
            iResp = FreedomResponse.GENERAL_ERROR
        ElseIf Regex.Matches(sResponse, "badge=,").Count > 0 Then  ' this is a Bad encrpytion error!
            iResp = FreedomResponse.ENCRYPTION_ERROR
        Else
            iResp = FreedomResponse.SUCCESS
        End If

        Return iResp
    End Function

    ''' <summary>
    ''' Builds a 16-character key from characters 32 to 125. Bytes of 188 and above are drawn again,
    ''' because 188 is twice 94, so each of the 94 characters stays equally likely; e.g. byte 100
    ''' gives 32 + 6 = 38.
    ''' </summary>
    Public Function PrivateKeyGenerator() As String
        Dim sKey As String = ""
        Using oRng As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
            Dim bBuf(0) As Byte
            For iKeyLen As Integer = 1 To PRIVATE_KEY_LENGTH
                Dim iCh As Integer = -1
                While iCh < 0
                    oRng.GetBytes(bBuf)
                    If bBuf(0) < 188 Then
                        iCh = 32 + (bBuf(0) Mod 94)
                    End If
                End While
                sKey &= Chr(iCh)
            Next
        End Using
        Return sKey
    End Function

    ''' <summary>
    ''' Decrypts after turning the key into hex text; any exception gives an empty string.
    ''' </summary>
    Public Function DecryptDataString(sData As String, sPrivateKey As String) As String
        Dim oXT As New Ralvaria.Encryption.XTeaCrypto.XTea
        ' convert our unicode 1 byte/char privatekey to a 2 bytes/char hexstring
        sPrivateKey = strAsHexString(sPrivateKey)

        Try
            sData = oXT.decrypt(sData, sPrivateKey, True)
        Catch ex As Exception
            Return ""
        End Try
        Return sData
    End Function

    Public Function EncryptDataString(sData As String, sPrivateKey As String) As String
        Dim oXT As New Ralvaria.Encryption.XTeaCrypto.XTea
        ' convert our unicode 1 byte/char privatekey to a 2 bytes/char hexstring
        sPrivateKey = strAsHexString(sPrivateKey)
        Dim iLen As Integer
        Try
            ' Length rounded up to the next multiple of 8, always adding at least one byte: 13
            ' gives 16 and 16 gives 24.
            iLen = sData.Length + (8 - (sData.Length Mod 8))
            sData = oXT.encrypt(sData, sPrivateKey, iLen, True)  'Uses different ending characters
        Catch ex As Exception
            Return ""
        End Try
        Return sData
    End Function

    ''' <summary>
    ''' Accepts exactly PRIVATE_KEY_LENGTH characters, each an upper-case hex digit; lower-case
    ''' letters fail.
    ''' </summary>
    Private Function ValidatePrivateKey(sFreedomKey As String) As Boolean
        'full validation of key
        ' make sure the key is a hex (16 characters = 8 bty)
        If sFreedomKey.Length = PRIVATE_KEY_LENGTH Then
            For iK = 0 To sFreedomKey.Length - 1
                If Not "0123456789ABCDEF".Contains(sFreedomKey.Substring(iK, 1)) Then
                    Return False
                End If
            Next
            Return True
        Else
            Return False
        End If
    End Function

    ' HIGH LEVEL LOW LEVEL EXCHANGE
    '  Exchange (low level)
    '  this is the meat of the program, it sends and receives raw facts to and from the Freedom Controller
    ' helper function to construct our URL
    Public Function HTTPGetRelative(sPath As String, sFreedomIP As String, iFreedomPort As Integer, Optional iTimeout As Integer = -1) As String
        If iTimeout = -1 Then
            Return HttpGet("http://" & sFreedomIP & ":" & iFreedomPort & sPath, -1, "", "", "")
        End If
        Return HttpGet("http://" & sFreedomIP & ":" & iFreedomPort & sPath, iTimeout, "", "", "")
    End Function

    ''' <summary>
    ''' Same URL form for posts; sErr is not written.
    ''' </summary>
    Private Function HTTPPostRelative(sPath As String, sPostData As String, sFreedomIp As String, iFreedomPort As Integer, Optional iTimeout As Integer = -1, Optional ByRef sErr As String = "") As String
        If iTimeout = -1 Then
            Return HttpPost("http://" & sFreedomIp & ":" & iFreedomPort & sPath, sPostData, -1)
        End If
        Return HttpPost("http://" & sFreedomIp & ":" & iFreedomPort & sPath, sPostData, iTimeout)
    End Function

    ''' <summary>
    ''' Posts the code and maps the outcome: SUCCESS gives ACTIVITY_SEND_SUCCESS_PARSING_SUPPORTED
    ''' after comparing the panel's decision with the handheld's, TIMEOUT_ERROR gives
    ''' ACTIVITY_SEND_NEVER_RETURNED_SHOULD_RETRY, and other errors keep
    ''' ACTIVITY_SEND_SUCCESS_PARSING_NOT_SUPPORTED with a message in sErr.
    ''' </summary>
    Private Function SendWiegand(sFreedomKey As String,
                                 sFreedomIp As String,
                                 iFreedomPort As Integer,
                                 sDirection As String,
                                 sHexData As String,
                                 bFreedomRelaySense As Boolean,
                                 sFreedomResponseType As String,
                                 sFreedomSuccess As String,
                                 bAccessGranted As Boolean,
                                 ByRef sErr As String) As modXPEModelDataTypes.ACTIVITY_RESULT
        Dim sResp As String = ""
        Dim iResult As Integer
        Dim bSuccess As modXPEModelDataTypes.ACTIVITY_RESULT = modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_SEND_SUCCESS_PARSING_NOT_SUPPORTED 'this success return code defaults to parsing not supported
        Dim bAccessGrantedFromPush As Boolean = False
        iResult = PostWiegand(sResp, sFreedomKey, sFreedomIp, iFreedomPort, sDirection, sHexData)
        '-------------------
        If iResult = FreedomResponse.SUCCESS Then
            RaiseLoggedEvent("Full Response " & sResp, Logging.LOG_TYPE.DATABASE)
            ' The panel's decision comes from "relay=1," when relay sense is on, otherwise from
            ' "result=" plus the success value for BZR or "led=" plus it for LED, each followed by
            ' a comma; other response types never count as granted.
            If bFreedomRelaySense Then
                If sResp.Contains("relay=1,") Then
                    bAccessGrantedFromPush = True
                End If
            Else  'sense is buzzer
                If sFreedomResponseType = "BZR" Then
                    If sResp.Contains("result=" & sFreedomSuccess & ",") Then
                        bAccessGrantedFromPush = True
                    End If
                ElseIf sFreedomResponseType = "LED" Then
                    If sResp.Contains("led=" & sFreedomSuccess & ",") Then
                        bAccessGrantedFromPush = True
                    End If
                End If
            End If
            If bAccessGrantedFromPush <> bAccessGranted Then
                ' A mismatch is only logged; the result code is unchanged.
                RaiseLoggedEvent("Handheld Result does not match Panel result. Handheld=" & bAccessGranted.ToString & " Panel=" & bAccessGrantedFromPush.ToString, Logging.LOG_TYPE.ACTIONS)
            End If
            bSuccess = modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_SEND_SUCCESS_PARSING_SUPPORTED
        ElseIf iResult = FreedomResponse.TIMEOUT_ERROR Then
            sErr = "Timeout Error! - Result: " & sResp
            bSuccess = modXPEModelDataTypes.ACTIVITY_RESULT.ACTIVITY_SEND_NEVER_RETURNED_SHOULD_RETRY ' NEVER RETURNED -1
        ElseIf iResult = FreedomResponse.GENERAL_ERROR Then
            sErr = "General Error! - Result: " & sResp
        ElseIf iResult = FreedomResponse.ENCRYPTION_ERROR Then
            sErr = "Encryption Error! - Result: " & sResp
        Else
            sErr = "ERROR! Result: " & sResp
        End If
        Return bSuccess
    End Function
#End Region

    'helper function to convert hex data into hex label and value
    Public Function GetValue(sData As String, sField As String) As String
        Dim sValue As String = ""
        Dim sValues As String() = Split(sData, ",")
        For Each s As String In sValues
            Dim lVals As String() = Split(s, "=")
            If lVals.Length = 2 Then
                If lVals(0) = sField Then
                    sValue = lVals(1)
                End If
            End If
        Next
        Return sValue
    End Function

    ''' <summary>
    ''' Finds "&amp;name=", "?name=" or "/name=" ignoring case and returns the text up to the next
    ''' "&amp;" or the end, e.g. "x?raw=0x1A&amp;searched=true" with "searched" gives "true"; not
    ''' found gives an empty string.
    ''' </summary>
    Private Function ParseURL(sURL As String, sSection As String) As String
        Dim sRet As String = ""
        Dim iStart As Integer = 0
        Dim iEnd As Integer = 0

        iStart = InStr(sURL, "&" & sSection & "=", CompareMethod.Text)
        If iStart <= 0 Then
            iStart = InStr(sURL, "?" & sSection & "=", CompareMethod.Text)
            If iStart <= 0 Then
                iStart = InStr(sURL, "/" & sSection & "=", CompareMethod.Text)
            End If
        End If

        If iStart > 0 Then
            ' InStr is 1-based and points at the separator, so skipping the name length plus 2
            ' lands on the first value character.
            iStart += (Len(sSection) + 2) ' Remove name and '=' Sign
            iEnd = InStr(iStart, sURL, "&", CompareMethod.Text)
            If iEnd <= 0 Then
                iEnd = Len(sURL) + 1
            End If
            sRet = Mid(sURL, iStart, iEnd - iStart)
        End If
        Return sRet
    End Function
End Class
