' Synchronizes local database tables from an external source reached either through a WMI
' management scope or through the cOpenAccess client, with m_bUseOpenAccess choosing the path.
' UpdateTables runs the full sync in this order: sign-in check, PartialTableUpdates on the
' temp-table lists, users and badges, group memberships, pictures, fingerprints and software-event
' cleanup; each step runs only while the previous ones returned True. UpdatePartialTables and
' UpdateSingleTable reuse the same steps for smaller runs. Each entry point opens its own
' DbConnection for the temp tables and closes and disposes it in a Finally block. The remaining
' functions delete rows whose keys vanished, and test or rebuild the source connection.
Imports System.Collections.Generic
Imports System.Math
Imports System.Management
Imports System.Windows.Forms
Imports System.Data.Common
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports Ralvaria.Forms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class OnGuardDataManager
    Inherits DataManagerBase.cBaseDataManager

#Region "Variables"

#End Region

#Region "Sync Functions"

    'This function will remove all WMI objects from the source database from the destination DB
    Overridable Function TempTableRemoveHelper(sTable As String, sColumnName As String, lstData As List(Of Object), Optional ByRef iRowsAffected As Integer = 0, Optional ByRef conn As DbConnection = Nothing, Optional ByRef trans As DbTransaction = Nothing, Optional ByRef sErr As String = "", Optional bCloseConn As Boolean = True, Optional bIsText As Boolean = False) As Integer
        ' Works in two passes: first it finds destination keys that are absent from lstData, then
        ' it removes them all with a single DELETE. It returns the count from ExecuteNonQuery, or
        ' 0 when nothing qualifies.
        Dim lstSourceColData = New List(Of Object)
        ' NULL and empty keys are filtered out here, so this helper never deletes rows that lack a
        ' key.
        Dim sSourceSQL = "SELECT " & sColumnName & " from " & sTable & " WHERE " & sColumnName & " is not null AND " & sColumnName & " <> '' "
        RaiseLoggedEvent("DB Query for deleted records: " & sSourceSQL, LOG_TYPE.DATABASE)
        ' The HashSet gives constant-time lookups, and duplicate entries in lstData collapse into
        ' one.
        Dim lstAllSourceData = New HashSet(Of String)
        ' When GetDataRowsBySQL returns Nothing, lstSourceColData stays empty, so no DELETE runs
        ' and 0 is returned.
        Dim sourcerows = g_dbConn.GetDataRowsBySQL(sSourceSQL, conn, trans, sErr)
        If Not sourcerows Is Nothing Then
            'make a list of the source items we should have
            For Each sourceCol In lstData
                'the only null value are emails, which we now handle in the db layer
                If Not sourceCol Is Nothing Then
                    ' Keys are compared as strings, so an Integer 42 in lstData matches a column
                    ' value that CStr renders as "42".
                    lstAllSourceData.Add(CType(sourceCol, String))
                End If
            Next
            'now itterate the data getting the destination key
            For Each rowSource As DataRow In sourcerows
                ' CStr is safe here because the query above excluded NULL values.
                Dim srccol = CStr(rowSource(sColumnName))
                If Not lstAllSourceData.Contains(srccol) Then
                    Dim objSrc As New Object()
                    ' The raw column value is kept rather than its string, so numeric keys can be
                    ' written unquoted when bIsText is False.
                    objSrc = (rowSource(sColumnName))
                    lstSourceColData.Add(objSrc)
                End If
            Next
        End If
        ' The statement grows into "col = a OR col = b OR ...". For example, non-text keys 5 and 9
        ' on column id give "DELETE FROM t WHERE id = 5 OR id = 9 OR ", and the trailing " OR " is
        ' trimmed below.
        Dim sql = "DELETE FROM " & sTable & " WHERE "
        Dim iRowcount As Integer = 0
        If lstSourceColData.Count > 0 Then
            If bIsText Then
                For Each sID In lstSourceColData
                    ' Single quotes are doubled so that a text key such as O'Neil becomes
                    ' 'O''Neil' inside the literal.
                    sql &= sColumnName & " = '" & CStr(sID).Replace("'", "''") & "' OR "
                Next
            Else
                For Each sID In lstSourceColData
                    sql &= sColumnName & " = " & sID & " OR "
                Next
            End If

            ' This removes exactly the four characters of the final " OR ". It only runs when at
            ' least one key was appended, so the WHERE clause is never left empty.
            sql = sql.Substring(0, sql.Length - 4)
            ' The caller's conn and trans are passed through, so the delete joins whatever
            ' transaction the caller has open.
            iRowcount = g_dbConn.ExecuteNonQuery(sql, sErr, conn, trans)
        End If
        Return iRowcount
    End Function

    ''' <summary>
    ''' Refreshes one list on demand. It opens a dedicated connection, prepares the READERS temp
    ''' tables when needed, then dispatches on listName. Any exception sets sErr, is logged and
    ''' yields False.
    ''' </summary>
    Overrides Function UpdateSingleTable(sender As Object, listName As DataManagerBase.modDataManagerEnums.LISTS, bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean
        Dim connTempTables As DbConnection = Nothing
        Dim bReturn As Boolean = True
        Try
            connTempTables = g_dbConn.CreateDbConnection()
            connTempTables.Open()

            ' The five excluded lists are updated without temp tables. Every other list first gets
            ' the READERS temp tables created and synced, whichever list was requested.
            If listName <> DataManagerBase.modDataManagerEnums.LISTS.SEGMENT_REQUIREMENTS AndAlso
                listName <> DataManagerBase.modDataManagerEnums.LISTS.BADGE_TYPES AndAlso
                listName <> DataManagerBase.modDataManagerEnums.LISTS.PICTURES AndAlso
                listName <> DataManagerBase.modDataManagerEnums.LISTS.SYSTEM_USERS AndAlso
                listName <> DataManagerBase.modDataManagerEnums.LISTS.USERS Then
                If bReturn Then
                    bReturn = CreateOnGuardTempTables(DataManagerBase.modDataManagerEnums.LISTS.READERS, connTempTables, sErr)
                End If
                If Not bReturn Then
                    RaiseLoggedEvent("Error Creating Temp Tables for Readers Partial Sync: " & " " & sErr & Now.ToLongTimeString(), LOG_TYPE.ERROR)
                End If
                If bReturn Then
                    bReturn = SyncOnGuardTempTables(DataManagerBase.modDataManagerEnums.LISTS.READERS, connTempTables, sErr)
                    If Not bReturn Then
                        RaiseLoggedEvent("Error Synchronizing Temp Tables for Readers Partial Sync: " & " " & sErr & Now.ToLongTimeString(), LOG_TYPE.ERROR)
                    End If
                End If
            End If

            ' When the temp-table step failed, no list is touched and False is returned. Lists
            ' with no Case below fall through with bReturn still True.
            If bReturn Then
                Select Case listName
                    Case DataManagerBase.modDataManagerEnums.LISTS.BADGE_TYPES
                        If m_bUseOpenAccess Then
                            ' Maps each user's external_id, with its prefix removed, to the local
                            ' user id. When the query returns Nothing, the map stays Nothing and
                            ' is passed on that way.
                            Dim dictBadgeIdsUserIDs As Hashtable = Nothing
                            'build a hash of the existing user keys to the badge ids
                            Dim rows = g_dbConn.GetDataRowsBySQL("SELECT id,external_id FROM users WHERE deleted_at IS NULL and external_id IS NOT NULL and external_id <> ''")
                            If rows IsNot Nothing Then
                                dictBadgeIdsUserIDs = New Hashtable()
                                For Each rUser As DataRow In rows
                                    dictBadgeIdsUserIDs(RemoveDMPrefix(NullToString(rUser("external_id"), ""))) = rUser("id")
                                Next
                            End If
                            Dim lstBadgeData = GetBadgesForUpdateOpenAccess(SyncTypes.CustomSync, dictBadgeIdsUserIDs)
                            ' Here an empty badge result counts as failure. In UpdateTables, an
                            ' empty result only skips the apply step.
                            bReturn = lstBadgeData IsNot Nothing AndAlso lstBadgeData.Count > 0
                            If bReturn Then bReturn = ApplyOpenAccessBadgeChanges(SyncTypes.CustomSync, lstBadgeData)
                        Else
                            bReturn = UpdateBadgesDataConduit(SyncTypes.CustomSync, "")
                        End If
                    Case DataManagerBase.modDataManagerEnums.LISTS.COMPANIES
                        bReturn = UpdateCompanies(connTempTables)
                    Case DataManagerBase.modDataManagerEnums.LISTS.GROUPS
                        bReturn = UpdateGroups(connTempTables)
                    Case DataManagerBase.modDataManagerEnums.LISTS.GROUPS_READERS
                        bReturn = UpdateGroupsReaders(connTempTables)
                    Case DataManagerBase.modDataManagerEnums.LISTS.GROUPS_USERS
                        bReturn = UpdateGroupsUsers(SyncTypes.CustomSync)
                    Case DataManagerBase.modDataManagerEnums.LISTS.GROUPS_ZONES
                        bReturn = UpdateGroupsZones(connTempTables)
                    Case DataManagerBase.modDataManagerEnums.LISTS.PICTURES
                        bReturn = UpdateAllPictures()
                    Case DataManagerBase.modDataManagerEnums.LISTS.READERS
                        bReturn = UpdateReaders(connTempTables)
                    Case DataManagerBase.modDataManagerEnums.LISTS.TIMEZONES
                        bReturn = UpdateTimezones(connTempTables)
                    Case DataManagerBase.modDataManagerEnums.LISTS.TIMEZONE_INTERVALS
                        bReturn = UpdateTimezoneIntervals(connTempTables)
                    Case DataManagerBase.modDataManagerEnums.LISTS.USERS
                        ' With vehicle mappings on, badges are read and grouped per employee
                        ' first. When no badges come back, UpdateUsers is skipped and the result
                        ' stays True.
                        If m_bEnableVehicleMappings Then
                            Dim lstBadgeData As List(Of BaseData) = Nothing
                            Dim dictBadgeIdsUserIDs As Hashtable = New Hashtable()
                            If bReturn Then
                                lstBadgeData = GetBadgesForUpdateOpenAccess(SyncTypes.CustomSync, dictBadgeIdsUserIDs)
                            End If

                            Dim bAnyData As Boolean = (lstBadgeData IsNot Nothing AndAlso lstBadgeData.Count > 0)
                            Dim dictUsersAndBadgeData = BuildEmployeeListOfBadges(lstBadgeData)
                            If bAnyData And bReturn Then
                                bReturn = UpdateUsers(SyncTypes.CustomSync, dictUsersAndBadgeData)
                            End If
                        Else
                            bReturn = UpdateUsers(SyncTypes.CustomSync, Nothing)
                        End If
                    Case DataManagerBase.modDataManagerEnums.LISTS.ZONES
                        bReturn = UpdateZones(connTempTables)
                    Case DataManagerBase.modDataManagerEnums.LISTS.SYSTEM_USERS
                        Dim lstExistingLoginKeys = New List(Of String)()
                        ' SYSTEM_USERS only does work when fingerprint sync is enabled; otherwise
                        ' it returns True without changes.
                        If m_bsync_fingerprints_from_onguard Then
                            Dim sSql = "SELECT external_id from users where deleted_at IS NULL and external_id IS NOT NULL"
                            RaiseLoggedEvent("SQL Query: " & sSql, LOG_TYPE.DATABASE)
                            Dim rows = g_dbConn.GetDataRowsBySQL(sSql, sErr:=sErr)
                            ' If the query returns Nothing, the loop throws, and the Catch below
                            ' logs the error and returns False.
                            For Each r As DataRow In rows
                                lstExistingLoginKeys.Add(RemoveDMPrefix(NullToString(r("external_id"), "")))
                            Next
                            RaiseLoggedEvent("There are " & lstExistingLoginKeys.Count & " Users from OnGuard", LOG_TYPE.DATABASE)
                            bReturn = CheckForUpdatedFingerprintsAndUpdate(lstExistingLoginKeys, sErr)
                        End If
                End Select
            End If

        Catch ex As Exception
            sErr = ex.Message
            RaiseLoggedEvent("Error in UpdateSingleTable:" & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
            bReturn = False
        Finally
            ' Runs on every path, including exceptions, so the temp-table connection opened above
            ' is always released.
            If connTempTables IsNot Nothing Then
                If connTempTables.State = ConnectionState.Open Then
                    connTempTables.Close()
                End If
                connTempTables.Dispose()
                connTempTables = Nothing
            End If
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Groups badges into a Hashtable keyed by external_data_2, where each value is a List(Of
    ''' BaseData). Badges that are not BadgeData, or whose key is empty, are dropped; an empty or
    ''' Nothing input gives an empty table.
    ''' </summary>
    Private Function BuildEmployeeListOfBadges(lstbadges As List(Of BaseData)) As Hashtable
        Dim dictReturn = New Hashtable
        If lstbadges IsNot Nothing AndAlso lstbadges.Count > 0 Then
            'preserve on badge revokations by reversing the list order
            'This will result in a deleted badge being processed before 
            'the check for duplicates to enforce the 2 user to 1 car mapping
            'The con is that it also reverses the order which will cause a
            'sitation when cars are reassigned to deactivate the original car
            'before mapping the new one.
            lstbadges.Reverse()

            For Each baseBadge In lstbadges
                Dim badge As BadgeData = Nothing
                'Get all of the badge related field from control and put them in a table
                If TypeOf baseBadge Is BadgeData Then
                    badge = CType(baseBadge, BadgeData)
                    Dim sKey = NullToString(badge.external_data_2, "")
                    If Not String.IsNullOrEmpty(sKey) Then
                        ' Example: badges A(E1), B(E2), C(E1) become C, B, A after the reverse,
                        ' which yields E1 → [C, A] and E2 → [B].
                        If Not dictReturn.ContainsKey(sKey) Then
                            dictReturn(sKey) = New List(Of BaseData)()
                        End If
                        ' Hashtable values are typed Object, so this Add call is bound late, at
                        ' run time.
                        dictReturn(sKey).Add(badge)
                    End If
                End If
            Next
        End If
        Return dictReturn
    End Function
    ''' <summary>
    ''' Runs the temp-table-based lists with READERS as the temp-table set. The connection is passed
    ''' ByRef, so PartialTableUpdates opens it and this method closes it.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
        Dim connTempTables As DbConnection = Nothing
        Dim bReturn As Boolean = True
        RaiseLoggedEvent("Partial Update Begin: " & " " & Now.ToLongTimeString(), LOG_TYPE.VERBOSE)

        Try
            bReturn = PartialTableUpdates(connTempTables, DataManagerBase.modDataManagerEnums.LISTS.READERS)

        Catch ex As Exception
            RaiseLoggedEvent("UpdatePartialTables Error : " & " " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        Finally
            ' The connection was created inside PartialTableUpdates, so it is released here,
            ' whether that call succeeded or not.
            If connTempTables IsNot Nothing Then
                If connTempTables.State = ConnectionState.Open Then
                    connTempTables.Close()
                End If
                connTempTables.Dispose()
                connTempTables = Nothing
            End If
        End Try

        If bReturn Then
            RaiseLoggedEvent("Partial Update Finish:  " & Now.ToLongTimeString(), LOG_TYPE.VERBOSE)
        Else
            RaiseLoggedEvent("Partial Update Finish with Error:  " & Now.ToLongTimeString(), LOG_TYPE.VERBOSE)
        End If
        Return bReturn

    End Function
    ''' <summary>
    ''' Runs the shared table steps as a chain that stops at the first False: segments, temp-table
    ''' creation and sync, badge types, companies, zones, groups, readers, timezones, intervals,
    ''' then the groups-readers and groups-zones link tables.
    ''' </summary>
    Private Function PartialTableUpdates(ByRef connTempTables As DbConnection, ByVal lstType As DataManagerBase.modDataManagerEnums.LISTS) As Boolean

        Dim bReturn As Boolean = True
        Dim sErr As String = ""

        Try
            ' The connection is assigned to the ByRef parameter, so it is left open for the caller
            ' to close.
            connTempTables = g_dbConn.CreateDbConnection()
            connTempTables.Open()

            If bReturn Then
                bReturn = GetAndUpdateSegmentsList(Nothing, connTempTables, sErr)
            End If

            If bReturn Then
                bReturn = CreateOnGuardTempTables(lstType, connTempTables, sErr)
            End If

            If Not bReturn Then
                RaiseLoggedEvent("Error Creating Temp Tables : " & " " & sErr & Now.ToLongTimeString(), LOG_TYPE.ERROR)
            End If

            If bReturn Then
                bReturn = SyncOnGuardTempTables(lstType, connTempTables, sErr)
                If Not bReturn Then
                    RaiseLoggedEvent("Error Synchronizing Temp Tables : " & " " & sErr & Now.ToLongTimeString(), LOG_TYPE.ERROR)
                End If
            End If

            If bReturn Then
                bReturn = UpdateBadgeTypes(connTempTables)
            End If

            If bReturn Then
                bReturn = UpdateCompanies(connTempTables)
            End If
            If bReturn Then
                bReturn = UpdateZones(connTempTables)
            End If
            If bReturn Then
                bReturn = UpdateGroups(connTempTables)
            End If

            If bReturn Then
                bReturn = UpdateReaders(connTempTables)
            End If

            If bReturn Then
                bReturn = UpdateTimezones(connTempTables)
            End If
            If bReturn Then
                bReturn = UpdateTimezoneIntervals(connTempTables)
            End If

            If bReturn Then
                bReturn = UpdateGroupsReaders(connTempTables)
            End If
            If bReturn Then
                bReturn = UpdateGroupsZones(connTempTables)
            End If
            ' Watch lists are only synced when a watch-list table name is configured.
            If String.IsNullOrEmpty(m_sWatchListTable) = False Then
                If bReturn Then
                    bReturn = UpdateWatchLists(connTempTables)
                End If
            End If
        Catch ex As Exception
            ' Exceptions become False. The connection stays open for the caller's Finally block.
            RaiseLoggedEvent("Error in PartialTableUpdates: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
            bReturn = False
        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' Runs the full sync. m_bRunningFullSync is set for the duration and cleared near the end.
    ''' </summary>
    Overrides Function UpdateTables(sender As Object) As Boolean
        m_bRunningFullSync = True
        Dim connTempTables As DbConnection = Nothing
        Dim bReturn As Boolean = True
        RaiseLoggedEvent("Full OnGuard Update Begin: " & " " & Now.ToLongTimeString(), LOG_TYPE.VERBOSE)

        Try

            ' Signs in only when the current session token is invalid. Success is judged by an
            ' exact match on the display string that SignIn returns.
            If m_bUseOpenAccess Then
                If Not m_cOpenAccess.CheckValidSessionToken() Then
                    If Not m_cOpenAccess.SignIn(m_sWMILogin, m_sWMIPassword, m_sDirectoryID).sDisplayErr.Equals("Open Access Connection Success") Then
                        RaiseLoggedEvent("Cannot Connect to OpenAccess", LOG_TYPE.ERROR)
                        Return False
                    End If
                End If
            End If
            ' The user update timer is cleaned up before the sync and restarted with
            ' StartUsersUpdateTimer at the end.
            CleanupUserUpdateTimer()
            ' USERS_ENROLLMENTS_AND_WORK_AROUND selects which temp tables PartialTableUpdates
            ' builds for this run.
            bReturn = PartialTableUpdates(connTempTables, DataManagerBase.modDataManagerEnums.LISTS.USERS_ENROLLMENTS_AND_WORK_AROUND)
            If m_bUseOpenAccess Then
                Dim lstBadgeData As List(Of BaseData) = Nothing
                Dim dictBadgeIdsUserIDs As Hashtable = New Hashtable()
                Dim bBadgesRead As Boolean = False
                If bReturn Then
                    lstBadgeData = GetBadgesForUpdateOpenAccess(SyncTypes.FullSync, dictBadgeIdsUserIDs)
                    ' UpdateUsers sets the flag again for its own read, so the badge read's flag is kept here.
                    bBadgesRead = GetNoSyncFailures(SyncTypes.FullSync)
                End If

                Dim bAnyData As Boolean = (lstBadgeData IsNot Nothing AndAlso lstBadgeData.Count > 0)
                ' Because the grouping reverses lstBadgeData in place, the apply step below sees
                ' the badges in reversed order.
                Dim dictUsersAndBadgeData = BuildEmployeeListOfBadges(lstBadgeData)
                If bReturn Then
                    bReturn = UpdateUsers(SyncTypes.FullSync, dictUsersAndBadgeData)
                End If
                If bAnyData And bReturn Then
                    'apply the badge changes that were mapped to deleted users
                    'This needs to be done after the users are assigned and after deleted users are deleted
                    If Not bBadgesRead Then setNoSyncFailures(SyncTypes.FullSync, False)
                    bReturn = ApplyOpenAccessBadgeChanges(SyncTypes.FullSync, lstBadgeData)
                End If
            Else
                ' Without OpenAccess, users are written first, then badges are pulled through
                ' UpdateBadgesDataConduit.
                If bReturn Then
                    bReturn = UpdateUsers(SyncTypes.FullSync, Nothing)
                End If
                If bReturn Then
                    bReturn = UpdateBadgesDataConduit(SyncTypes.FullSync, "")
                End If
            End If
            If bReturn Then
                bReturn = UpdateGroupsUsers(SyncTypes.FullSync)
            End If
        Catch ex As Exception
            ' Exceptions are only logged, and bReturn keeps its last value. The picture and
            ' fingerprint steps below still check it.
            RaiseLoggedEvent(ex.ToString, LOG_TYPE.VERBOSE)
        Finally
            If connTempTables IsNot Nothing Then
                If connTempTables.State = ConnectionState.Open Then
                    connTempTables.Close()
                End If
                connTempTables.Dispose()
                connTempTables = Nothing
            End If
        End Try
        Dim sErr As String = ""
        Dim lstExistingLoginKeys = New List(Of String)()
        ' External ids are loaded once and shared by both the picture step and the fingerprint
        ' step.
        If m_bUseNewPicturesFunction = True Or m_bsync_fingerprints_from_onguard Then
            Dim sSql = "SELECT external_id from users where deleted_at IS NULL and external_id IS NOT NULL"
            RaiseLoggedEvent("SQL Query: " & sSql, LOG_TYPE.DATABASE)
            Dim rows = g_dbConn.GetDataRowsBySQL(sSql, sErr:=sErr)
            ' A failed query sets bReturn to False, which skips the picture and fingerprint steps
            ' below.
            If rows Is Nothing Then
                bReturn = False
            Else
                For Each r As DataRow In rows
                    lstExistingLoginKeys.Add(RemoveDMPrefix(NullToString(r("external_id"), "")))
                Next
            End If
            RaiseLoggedEvent("There are " & lstExistingLoginKeys.Count & " Users from OnGuard", LOG_TYPE.DATABASE)
        End If
        If m_bUseNewPicturesFunction Then
            If bReturn Then
                bReturn = CheckForUpdatedPicturesAndUpdate(lstExistingLoginKeys, sErr)
            End If
        Else
            ' The stored pictures marker picks the mode. When it is empty, all pictures are
            ' reloaded; otherwise a partial update runs, and if that returns False or throws, a
            ' full reload follows.
            Dim previousSyncUpdate = GetLastExternalData("pictures", "external_data", Nothing, Nothing)
            If previousSyncUpdate = "" Then
                If bReturn Then
                    bReturn = UpdateAllPictures()
                End If
            Else
                If bReturn Then
                    Dim bPictureUpdatedSuccessfully As Boolean = False
                    Try
                        bPictureUpdatedSuccessfully = UpdatePartialPictures(previousSyncUpdate)
                    Catch ex As Exception
                        bPictureUpdatedSuccessfully = False
                    End Try
                    If Not bPictureUpdatedSuccessfully Then
                        bReturn = UpdateAllPictures()
                    End If
                End If
            End If
        End If

        If m_bsync_fingerprints_from_onguard Then
            If bReturn Then
                bReturn = CheckForUpdatedFingerprintsAndUpdate(lstExistingLoginKeys, sErr)
            End If
        End If

        If m_bActivitySoftwareEvents Then
            ' Counts processed software events last updated more than
            ' m_iDaysBetweenSoftwareEventCleanup days ago. For example, a value of 14 sets the
            ' cutoff at 14 days before now. The count lets the DELETE be skipped when nothing
            ' qualifies.
            Dim iCount = g_dbConn.ExecuteScalarQuery("SELECT COUNT(id) FROM software_event_queue WHERE processed <> 0 AND updated_at < '" &
                                                     Format(DateTime.Now.AddDays(0 - m_iDaysBetweenSoftwareEventCleanup), "yyyy-MM-dd HH:mm:ss.FFFFFFF") & "'",)

            If iCount > 0 Then

                Dim sSQL As String = "DELETE FROM software_event_queue WHERE processed <> 0 AND updated_at < '" &
                                                     Format(DateTime.Now.AddDays(0 - m_iDaysBetweenSoftwareEventCleanup), "yyyy-MM-dd HH:mm:ss.FFFFFFF") & "'"
                Dim iret As Integer = g_dbConn.ExecuteNonQuery(sSQL, sErr)

                ' ExecuteNonQuery's -1 is treated as failure; 0 or more counts as success.
                If iret > -1 Then
                    RaiseLoggedEvent("Removed " & iret & " old software Events", LOG_TYPE.DATABASE)
                Else
                    RaiseLoggedEvent("Failed to remove old software events. There are " & iCount & " events that are passd the due date to remove.  Error: " & sErr, LOG_TYPE.ERROR)
                End If
            End If
        End If
        m_bRunningFullSync = False
        StartUsersUpdateTimer(7)
        RaiseLoggedEvent("Full OnGuard Update Finish:  " & Now.ToLongTimeString(), LOG_TYPE.VERBOSE)
        Return bReturn
    End Function

#End Region

    ''' <summary>
    ''' Reuses the cached m_connectionScope under scopeConnLock and probes it by creating an
    ''' instance of the Lnl_Visit class. On any failure it replaces the scope with a new one. It
    ''' returns the scope even after a failure, and that scope may be Nothing.
    ''' </summary>
    Public Function TestScopeConnect(ByRef sErr As String) As ManagementScope
        Dim bConnectSuccess As Boolean = False
        SyncLock (scopeConnLock)
            Try
                If m_connectionScope Is Nothing OrElse _
                    m_connectionScope.IsConnected = False Then
                    ' If this returns Nothing, Connect below throws, and the Catch leads to a
                    ' second attempt after the Try block.
                    m_connectionScope = Me.CreateNewConnectionScope(sErr)

                End If
                m_connectionScope.Connect()
                Dim mPath As New Management.ManagementPath("Lnl_Visit")
                Dim path As New Management.ManagementClass(m_connectionScope, mPath, Nothing)

                ' The instance is created only as a connectivity probe and is not used further.
                Dim aVisits = path.CreateInstance()
                bConnectSuccess = True
            Catch ex As Exception
                sErr = GetExceptionText(ex, 25)
                bConnectSuccess = False
            End Try
            If Not bConnectSuccess Then
                m_connectionScope = Me.CreateNewConnectionScope(sErr)
            End If
        End SyncLock
        Return m_connectionScope
    End Function

    ''' <summary>
    ''' When m_bWMIUseLogin is set, the stored credentials are used with packet-level
    ''' authentication. On any error, sErr is set and Nothing is returned.
    ''' </summary>
    Public Function CreateNewConnectionScope(Optional ByRef sErr As String = "") As ManagementScope
        Dim connector As ManagementScope = Nothing
        Try
            Dim opt As New ConnectionOptions
            If m_bWMIUseLogin Then
                opt.Username = m_sWMILogin
                opt.Password = m_sWMIPassword
                opt.Authentication = AuthenticationLevel.Packet
            End If
            connector = New ManagementScope(m_sJustNamespace, opt)
            connector.Connect()

        Catch ex As Exception
            sErr = ex.Message
            Return Nothing
        End Try
        Return connector
    End Function

    ''' <summary>
    ''' Replaces m_cOpenAccess with a new client and tests a sign-in, signing out again on success.
    ''' When CheckValidSessionToken is already True, no sign-in is tried, so the result stays False.
    ''' </summary>
    Private Function TestConnect(ByRef sErr As String) As Boolean
        Dim bReturn As Boolean = False

        If m_bUseOpenAccess Then
            Try
                m_cOpenAccess = New cOpenAccess(m_sRemoteName, m_sOpenAccessPort, m_bTraceSoftwareEventsOpenAccess, m_iRequestTimeout, m_sSubscriptionDescription)
                If Not m_cOpenAccess.CheckValidSessionToken() Then
                    Dim sOATest As String = m_cOpenAccess.SignIn(m_sWMILogin, m_sWMIPassword, m_sDirectoryID).sDisplayErr
                    If sOATest.Equals("Open Access Connection Success") Then
                        bReturn = True
                        m_cOpenAccess.SignOut()
                    Else
                        sErr = sOATest
                    End If
                    RaiseLoggedEvent("Open Access: " & sOATest, LOG_TYPE.VERBOSE)
                End If
            Catch ex As Exception
                sErr = ex.Message & " Check Remote Computer Name and/or OpenAccess Port Settings"
                bReturn = False
            End Try
        Else
            Try
                Dim scope = CreateNewConnectionScope(sErr)
                If scope Is Nothing Then Return False
                ' WMI path: Lnl_Directory is queried only to prove the scope works.
                Dim query As New ObjectQuery("SELECT * FROM Lnl_Directory")
                Dim searcher As New ManagementObjectSearcher(scope, query)
                ' Enumerating the results forces the query to run, so any WMI error surfaces here
                ' and turns into False.
                For Each oReturn As ManagementObject In searcher.Get
                Next
                bReturn = True
            Catch ex As Exception
                sErr = ex.Message
                bReturn = False
            End Try
        End If
        Return bReturn
    End Function


End Class
