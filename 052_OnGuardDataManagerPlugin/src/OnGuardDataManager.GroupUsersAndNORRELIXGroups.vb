' Synchronises OnGuard access-level assignments into the local groups-users cache and builds extra
' assignments for two fixed groups from user-defined field values. UpdateGroupsUsers first reads
' every access level ID. It then gathers each level's assignments, either from paged OpenAccess
' JSON or from a WMI query, maps them against a table of currently valid badges over one shared
' database connection, and raises removed and updated events for the cache. When
' m_bCustomAccessLevelsForNORRELIX is set, it also runs the NORRELIX handling on that connection
' and sends the resulting assignments to OnGuard, but only if the whole update succeeded. The
' NORRELIX helpers read the 'All Access' and 'Camp Access' groups, the M1, M2 and MEDICAL field
' definitions and per-badge field values, and turn one badge or user into zero, one or two
' assignments.
Imports System.IO.Ports
Imports System.Management
Imports System.Net.Mail
Imports System.Data.Common
Imports System.Collections.Concurrent
Imports Ralvaria.Forms.frmProgress
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Newtonsoft.Json.Linq
Imports DataManagerBase
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Windows.Forms

Partial Public Class OnGuardDataManager
    Inherits cBaseDataManager

#Region "Member Variables"

    ''' <summary>
    ''' Gates both the NORRELIX assignment step inside UpdateGroupsUsers and the later send of those
    ''' assignments to OnGuard; when False neither runs and only the plainly mapped assignments
    ''' reach the cache.
    ''' </summary>
    Private m_bCustomAccessLevelsForNORRELIX As Boolean

#End Region

#Region "User, Badge, Credential, AccessLevel Updating"

    ''' <summary>
    ''' Update Groups Users from the database to the local cache
    ''' </summary>
    ''' <returns></returns>
    Private Function UpdateGroupsUsers(syncType As SyncTypes) As Boolean

        ' Stays True unless the NORRELIX step reports failure or an exception is caught; it
        ' decides whether deletions are worked out and whether NORRELIX assignments are sent.
        Dim bRet As Boolean = True

        Dim lstBadgeAssignments As New List(Of BaseData)
        ' Collects the external_id of every mapped assignment and is handed to the NORRELIX step.
        Dim hsChangedExternalIDs As New HashSet(Of String)
        Dim lstDeletedRecords As New List(Of BaseData)
        Dim lstRawAssignments As New List(Of Object)
        ' These two stay Nothing unless the NORRELIX handling call assigns them; they are passed
        ' on to the send step after the cache update.
        Dim lstGroupAssignments As List(Of GroupUserData) = Nothing
        Dim lstNORRELIXAssignments As List(Of GroupUserData) = Nothing
        Dim conn As DbConnection = Nothing

        Try

            'Get access levels first
            Dim drSet As DataRowCollection
            Dim sSQL As String
            Dim sErr As String = ""

            ' Access levels are read from the database even in OpenAccess mode; each ID then
            ' drives one assignment query below.
            sSQL = "SELECT ID FROM LNL_ACCESSLEVEL"
            RaiseLoggedEvent("DB Query:  " & sSQL, LOG_TYPE.WARNING)

            drSet = g_dbConn.GetDataRowsBySQL(sSQL, Nothing, Nothing, sErr)

            ' A failed query and an empty result are both fatal here, and returning before any
            ' assignment is fetched leaves the cache untouched.
            If drSet Is Nothing Then
                RaiseLoggedEvent("Error Getting AccessLevels:" & sErr, LOG_TYPE.CRITICAL)
                Return False
            End If

            If drSet.Count = 0 Then
                RaiseLoggedEvent("No Access Levels!", LOG_TYPE.CRITICAL)
                Return False
            End If

            ' Marks this sync type as having no failures before any paging starts; if the flag no
            ' longer reads True when deletions are considered, the delete pass is skipped.
            setNoSyncFailures(syncType, True)

            For Each dRow As DataRow In drSet

                Dim objRet As Object = Nothing
                Dim iObjs As Integer = 0

                'Query for group assignments
                sSQL = "SELECT * FROM Lnl_AccessLevelAssignment WHERE ACCESSLEVELID="
                ' A NULL ID becomes -1 and is still queried.
                Dim accessID As Integer = NullToInteger(dRow("ID"), -1)
                sSQL &= accessID.ToString

                RaiseLoggedEvent("Management Query:  " & sSQL, LOG_TYPE.WARNING)

                If m_bUseOpenAccess Then

                    Dim sFilter As String
                    sFilter = "ACCESSLEVELID="
                    accessID = NullToInteger(dRow("ID"), -1)
                    sFilter &= accessID.ToString

                    Dim liJSON As ConcurrentQueue(Of String)

                    ' Fetches every page for this access level with the same ACCESSLEVELID filter,
                    ' returned as a queue of JSON strings.
                    liJSON = GetOpenAccessDataMultiThreaded("Lnl_AccessLevelAssignment", True, 1, m_iPageSize, "", -1, sFilter, syncType)

                    Dim dtAssignments As DataTable = Nothing

                    If liJSON IsNot Nothing AndAlso liJSON.Count > 0 Then
                        Dim sJson As String = ""
                        ' Each JSON string is parsed into its own table; the first becomes the
                        ' accumulator and later tables are appended row by row with ImportRow, so
                        ' the combined table keeps the first table's schema.
                        While liJSON.Count > 0

                            liJSON.TryDequeue(sJson)
                            If sJson IsNot "" Then
                                Dim dt As DataTable = ParseOpenAccessJSONItemList("LNL_AccessLevelAssignment", sJson)
                                If dtAssignments Is Nothing Then
                                    dtAssignments = dt
                                Else
                                    For Each dRow1 As DataRow In dt.Rows
                                        dtAssignments.ImportRow(dRow1)
                                    Next
                                End If
                            End If

                        End While

                        ' objRet then holds a DataRowCollection, so the loop below walks DataRows
                        ' in OpenAccess mode and ManagementObjects in WMI mode; both are later
                        ' read by column name.
                        objRet = dtAssignments.Rows

                    End If
                Else
                    Dim SearcherAssignments As ManagementObjectSearcher
                    ' A fresh WMI scope is tested for every access level, and a failed connection
                    ' aborts the whole update before the shared database connection is opened.
                    Dim ScopeAssignments As ManagementScope = TestScopeConnect(sErr)
                    If ScopeAssignments Is Nothing Then
                        RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sErr, LOG_TYPE.CRITICAL)
                        Return False
                    End If

                    SearcherAssignments = New ManagementObjectSearcher(ScopeAssignments, New ObjectQuery(sSQL))
                    objRet = SearcherAssignments.Get
                    SearcherAssignments.Dispose()
                End If

                iObjs = 0
                If objRet IsNot Nothing Then
                    ' Raw objects are only collected here; mapping waits until every access level
                    ' has been read and the valid-badge table exists.
                    For Each oBadgeAssign In objRet
                        lstRawAssignments.Add(oBadgeAssign)

                        iObjs += 1
                        ' Progress is logged at counts 1, 101, 201 and so on, plus a final total
                        ' after the loop.
                        If (iObjs Mod 100 = 1) Then RaiseLoggedEvent("Lnl_AccessLevelAssignment " & iObjs, LOG_TYPE.WARNING)
                    Next
                    RaiseLoggedEvent("Lnl_AccessLevelAssignment " & iObjs, LOG_TYPE.WARNING)

                    'Dispose of the object (technically you're not supposed to call Dispose on the querycollection since most of the time it will do dispose itself)
                    If TypeOf objRet Is ManagementObject Then
                        objRet.Dispose()
                        objRet = Nothing
                    End If
                End If
            Next

            ' One connection is shared by mapping, NORRELIX handling and deleted-record lookup.
            ' The Finally block closes it, including on the early Return False below.
            conn = g_dbConn.CreateDbConnection("")
            conn.Open()

            Dim iBadgedAssignments As Integer = 0

            'Get badge validity
            Dim sSQLBadge = "SELECT user_id, external_id FROM badges where badges.deleted_at IS NULL AND " &
                " (badges.invalid IS NULL or badges.invalid = '')"

            ' Only badges that are not soft-deleted and whose invalid column is NULL or empty
            ' count as valid.
            Dim dataBadges As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQLBadge, conn, Nothing, sErr)

            If dataBadges Is Nothing Then
                RaiseLoggedEvent("Mapping Groups Users: Badges Table Lookup Failed:" & sErr, LOG_TYPE.WARNING)
                ' This Return exits before the cache-update code after the Try block, so no events
                ' are raised; the Finally block still closes conn.
                Return False
            End If

            Dim hsValidBadges As New Hashtable
            For Each dr As DataRow In dataBadges
                ' Keys are stored with the DM prefix removed; the first user_id seen for a key
                ' wins, later duplicates are skipped, and empty keys are never stored.
                Dim sBadgeKey As String = RemoveDMPrefix(NullToString(dr("external_id"), ""))
                Dim iBadgeUser As Integer = NullToInteger(dr("user_id"), -1)
                If Not String.IsNullOrEmpty(sBadgeKey) Then
                    If Not hsValidBadges.ContainsKey(sBadgeKey) Then
                        hsValidBadges.Add(sBadgeKey, iBadgeUser)
                    End If
                End If
            Next

            Dim iInvalidAssignments As Integer = 0

            For Each obj In lstRawAssignments
                ' The last argument is the inverse of m_bUseOpenAccess, so it is True exactly for
                ' WMI objects; a Nothing result means the assignment was not mapped.
                Dim gud As GroupUserData = OnGuardMapGroupUser(obj, conn, hsValidBadges, Not m_bUseOpenAccess)
                If gud IsNot Nothing Then
                    iBadgedAssignments += 1
                    lstBadgeAssignments.Add(gud)
                    hsChangedExternalIDs.Add(gud.external_id)

                    ' Logged at 1, 1001, 2001 and so on.
                    If iBadgedAssignments Mod 1000 = 1 Then RaiseLoggedEvent("Mapping Groups Users: " & iBadgedAssignments & "/" & lstRawAssignments.Count, LOG_TYPE.WARNING)
                Else
                    'If its an invalid assignment, we still need to increase our count, but dont add to list
                    If Not hsValidBadges.ContainsKey(NullToString(obj("BADGEKEY"), "")) Then
                        iInvalidAssignments += 1
                    End If
                End If
            Next
            If iBadgedAssignments > 0 Then
                RaiseLoggedEvent("Mapping Groups Users: " & iBadgedAssignments & "/" & lstRawAssignments.Count &
                                 " (" & iInvalidAssignments & " invalid assignments)", LOG_TYPE.WARNING)
            End If

            ' The raw objects are not needed once mapped, and clearing them frees memory before
            ' the NORRELIX and deletion work.
            lstRawAssignments.Clear()

            If m_bCustomAccessLevelsForNORRELIX Then
                'Convert group and user data into assignments for the NORRELIX groups
                bRet = NORRELIXHandleAssignments(lstBadgeAssignments, lstGroupAssignments, lstNORRELIXAssignments, hsChangedExternalIDs, conn, sErr)
            End If

            'Get deleted records from the database then perform update
            If bRet AndAlso GetNoSyncFailures(syncType) Then
                ' Deletions are worked out only when the NORRELIX step succeeded and no sync
                ' failure was recorded. The mapped assignments in lstBadgeAssignments are passed
                ' as the reference set, so a partial set must not reach this call.
                If m_bEnableDeleteRecords Then lstDeletedRecords = GetDeletedRecords("groups_users", lstBadgeAssignments, True, conn)
            End If

        Catch ex As Exception
            ' After a caught exception, execution still reaches the cache update below, so
            ' whatever was mapped before the failure is raised as updated; only the NORRELIX send
            ' is skipped.
            RaiseLoggedEvent("UpdateGroupsUsers Exception: " & GetExceptionText(ex, 25), LOG_TYPE.CRITICAL)
            bRet = False
        Finally
            If (conn IsNot Nothing) Then
                If conn.State = ConnectionState.Open Then conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        'Update cache
        If lstDeletedRecords.Count > 0 Then RaiseGroupsUsersRemoved(lstDeletedRecords)
        ' Removals are raised before updates, and unlike the early Returns this point is also
        ' reached after a caught exception.
        If lstBadgeAssignments.Count > 0 Then RaiseGroupsUsersUpdated(lstBadgeAssignments)

        If bRet Then
            ' Runs after the shared connection is closed, and only while bRet is still True.
            If m_bCustomAccessLevelsForNORRELIX Then NORRELIXSendAssignmentsToOnguard(lstGroupAssignments, lstNORRELIXAssignments)
        End If

        Return bRet

    End Function

#End Region

#Region "NORRELIX Assignment Groups"

    ''' <summary>
    ''' Return the NORRELIX assignments for a badge or user
    ''' </summary>
    ''' <returns></returns>
    Private Function NORRELIXGetAssignmentsForUserOrBadge(bd As BadgeData, ud As UserData, lstGroups As List(Of GroupData), sBadgeExternalID As String, lstUDFs As List(Of UDFData), _
                                            Optional htCustomFields As Hashtable = Nothing) As List(Of GroupUserData)

        ' Every early return below hands back this list, which may be empty or hold only the Camp
        ' Access row.
        Dim lstAssignments As New List(Of GroupUserData)

        Dim MF1 As Integer = -1
        Dim MF2 As Integer = -1
        Dim MMEDICAL As Integer = -1
        Dim iUserID As Integer = -1
        Dim bF1 As Boolean = False
        Dim bF2 As Boolean = False
        Dim bMedical As Boolean = False

        Dim htUDFs As Hashtable = Nothing

        If ud Is Nothing AndAlso bd Is Nothing Then
            Return lstAssignments
        End If

        If bd IsNot Nothing AndAlso htCustomFields Is Nothing Then
            'Since there is no badge-level API, we're going to use the passed UDFs and Custom Fields
            Return lstAssignments
        End If

        htUDFs = htCustomFields
        ' When a user is given, its own field table must be non-empty even if htCustomFields was
        ' supplied, though the supplied table still takes precedence when both exist.
        If ud IsNot Nothing Then
            If ud.htCustomFields Is Nothing OrElse ud.htCustomFields.Count = 0 Then Return lstAssignments
        End If

        If htUDFs Is Nothing Then
            htUDFs = ud.htCustomFields
        End If

        If htUDFs Is Nothing OrElse htUDFs.Count = 0 Then
            Return lstAssignments
        End If

        If lstUDFs Is Nothing OrElse lstUDFs.Count = 0 Then
            Return lstAssignments
        End If

        'Collect UDF Ids needed from lstUDFs
        iUserID = If(bd IsNot Nothing, bd.user_id, ud.id)
        ' This check only stops badge-only calls; a user whose id is 0 or less still continues.
        If ud Is Nothing AndAlso iUserID <= 0 Then
            Return lstAssignments
        End If

        'Create a "Camp Access" assignment if group is found
        Dim adgroup As GroupData = lstGroups.FirstOrDefault(Function(gd) gd.name = "Camp Access")
        If adgroup IsNot Nothing Then
            Dim aurow As New Ralvaria.Models.GroupUserData With {.group_id = adgroup.id}

            aurow.external_data = sBadgeExternalID
            aurow.user_id = iUserID

            ' The assignment key joins the group's external_id and the badge external id with a
            ' colon, e.g. group 'G7' and badge 'B12' give 'G7:B12'.
            aurow.external_id = adgroup.external_id & ":" & sBadgeExternalID

            'This has to always be added no matter what for the group to work later
            lstAssignments.Add(aurow)
        End If

        ' A field whose definition is missing keeps its ID at -1 and so matches no key above zero.
        For Each oUDFData In lstUDFs
            Select Case oUDFData.name
                Case "M1"
                    MF1 = oUDFData.id
                Case "M2"
                    MF2 = oUDFData.id
                Case "MEDICAL"
                    MMEDICAL = oUDFData.id
            End Select
        Next

        ' Entries are DictionaryEntry items compared late-bound, and values are upper-cased so
        ' 'completed' and 'Completed' both count. Example: with M1 ID 5 and MEDICAL ID 7, the
        ' table {5:'completed', 7:'Fit'} sets bF1 and leaves bMedical False.
        For Each iUDFID In htUDFs
            Dim iKey = iUDFID.key
            If iKey = MF1 Then
                bF1 = iUDFID.value.ToUpper = "COMPLETED"
            ElseIf iKey = MF2 Then
                bF2 = iUDFID.value.ToUpper = "COMPLETED"
            ElseIf iKey = MMEDICAL Then
                bMedical = iUDFID.value.ToUpper = "UNFIT"
            End If
        Next

        ' MEDICAL 'UNFIT' overrides M1 and M2, but the Camp Access row, already added, is still
        ' returned.
        If bMedical Then
            Return lstAssignments
        End If

        ' Either completed field is enough; the table above yields Camp Access plus All Access,
        ' while {5:'completed', 7:'unfit'} yields Camp Access alone.
        If bF1 OrElse bF2 Then

            'Create an "All Access" assignment if group is found
            Dim ctgroup As GroupData = lstGroups.FirstOrDefault(Function(gd) gd.name = "All Access")
            ' Without an All Access group the list keeps only the Camp Access row, if one was
            ' made.
            If ctgroup Is Nothing Then Return lstAssignments
            Dim cturow As New Ralvaria.Models.GroupUserData With {.group_id = ctgroup.id, .user_id = iUserID}

            cturow.external_data = sBadgeExternalID
            cturow.external_id = ctgroup.external_id & ":" & sBadgeExternalID

            lstAssignments.Add(cturow)

        End If

        Return lstAssignments

    End Function

    ''' <summary>
    ''' Reads the two NORRELIX groups that are not deleted and have an external_id; on a failed or
    ''' empty query it returns an empty list and leaves lstGroupIDs as the caller passed it.
    ''' </summary>
    Private Function NORRELIXGetGroups(conn As DbConnection, ByRef sErr As String, Optional ByRef lstGroupIDs() As Integer = Nothing) As List(Of GroupData)

        Dim lstGroups As New List(Of GroupData)
        Dim sSQL As String

        'Filter NORRELIX Groups Here

        sSQL = "SELECT * from groups where deleted_at is null and external_id IS NOT NULL and name in ('All Access','Camp Access')"

        Dim dataGroups As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, Nothing, sErr)
        If dataGroups IsNot Nothing AndAlso dataGroups.Count > 0 Then

            For Each drGroup As DataRow In dataGroups

                Dim grdRet As New GroupData(drGroup)
                If grdRet IsNot Nothing Then lstGroups.Add(grdRet)
            Next

            ' IDs are filled in the same order as the returned list.
            lstGroupIDs = lstGroups.Select(Function(x) x.id).ToArray
        End If

        Return lstGroups

    End Function

    ''' <summary>
    ''' Returns the M1, M2 and MEDICAL field definitions; a failed lookup is logged as a warning and
    ''' gives an empty list, which makes NORRELIXGetAssignmentsForUserOrBadge return no assignments.
    ''' </summary>
    Private Function NORRELIXGetUDFs(conn As DbConnection, ByRef sErr As String) As List(Of UDFData)

        Dim lstUDFs As New List(Of UDFData)
        Dim sSQL As String

        sSQL = "SELECT * FROM udfs where udfs.name IN ('M1','M2','MEDICAL')"
        Dim dataUDFs As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, Nothing, sErr)

        If dataUDFs Is Nothing Then
            RaiseLoggedEvent("UDFs Table Lookup Failed:" & sErr, LOG_TYPE.WARNING)
            Return lstUDFs
        End If

        For Each dr As DataRow In dataUDFs
            lstUDFs.Add(New UDFData(dr))
        Next
        Return lstUDFs

    End Function

    ''' <summary>
    ''' Fills per-badge field tables for the three NORRELIX fields, either for every valid badge or,
    ''' when bd is given, for that one badge's user. Entries are looked up by the badge external id
    ''' with the DM prefix removed, and both dictionaries are only added to, never cleared.
    ''' </summary>
    Private Sub NORRELIXGetBadgeUDFs(ByRef dictBadges As Dictionary(Of Integer, BadgeData), ByRef dictBadgeUDFs As Dictionary(Of Integer, Hashtable), _
                                conn As DbConnection, ByRef sErr As String, Optional ByVal bd As BadgeData = Nothing)

        'Badge UDFs will hit an OpenAccess endpoint if it exists; otherwise just sync from database

        Dim sSQL As String

        ' A single badge with no external id, or one marked invalid, is skipped entirely, leaving
        ' both dictionaries unchanged.
        If bd IsNot Nothing AndAlso (String.IsNullOrEmpty(bd.external_id) OrElse Not String.IsNullOrEmpty(bd.invalid)) Then
            Return
        End If

        ' Without bd the query joins badges, so a user with two valid badges yields each field row
        ' twice, once per badge; with bd the badge columns and filters are left out and rows are
        ' limited to that badge's user.
        sSQL = "
      SELECT uu.value, uu.user_id, uu.udf_id, users.external_id" & If(bd Is Nothing, ", badges.external_id as badge_external_id, badges.id, invalid ", " ") & "FROM users_udfs uu 
      INNER JOIN users ON users.id = uu.user_id
      INNER JOIN udfs ON udfs.id = uu.udf_id " & If(bd Is Nothing, "INNER JOIN badges ON badges.user_id = users.id", "") & " WHERE uu.deleted_at IS NULL AND udfs.deleted_at IS NULL AND users.deleted_at IS NULL " &
      If(bd Is Nothing, "AND badges.deleted_at IS NULL", "") & " AND uu.external_id IS NOT NULL AND users.external_id IS NOT NULL " & If(bd Is Nothing, "AND badges.external_id IS NOT NULL", "") _
                                            & If(bd Is Nothing, " AND (invalid IS NULL OR invalid = '')", "") & " AND udfs.name IN ('M1','M2','MEDICAL')"
        If bd IsNot Nothing Then sSQL &= " AND uu.user_id = " & bd.user_id

        Dim dataUDFs As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, Nothing, sErr)

        ' A failed query and an empty result both return quietly; sErr is passed straight through
        ' to the query call.
        If dataUDFs Is Nothing OrElse dataUDFs.Count = 0 Then Return

        For Each drUDF As DataRow In dataUDFs
            ' In single-badge mode every row belongs to bd, so its external id is the key for all
            ' of them.
            Dim sBKey As String = RemoveDMPrefix(If(bd Is Nothing, NullToString(drUDF.Item("badge_external_id"), ""), bd.external_id))

            Dim sUex_id As String = RemoveDMPrefix(NullToString(drUDF.Item("external_id"), ""))
            Dim iUUser_id As Integer = NullToInteger(drUDF.Item("user_id"), -1)
            Dim sUinvalid As String = If(bd Is Nothing, NullToString(drUDF.Item("invalid"), ""), bd.invalid)

            Dim bdRet As BadgeData = Nothing
            ' The first row for a badge creates a minimal BadgeData holding only key, user and
            ' invalid state; later rows reuse it.
            If (Not dictBadges.TryGetValue(sBKey, bdRet)) Then
                Dim bd2 As New BadgeData
                bd2.external_id = sBKey
                bd2.user_id = iUUser_id
                bd2.invalid = sUinvalid
                bdRet = bd2
                dictBadges(sBKey) = bdRet
            End If

            'Second, handle UserData
            Dim htUDFs As Hashtable = Nothing
            If (Not dictBadgeUDFs.TryGetValue(sBKey, htUDFs)) Then
                htUDFs = New Hashtable
                dictBadgeUDFs(sBKey) = htUDFs
            End If
            Dim iUDFKey As Integer = NullToInteger(drUDF.Item("udf_id"), -1)
            Dim sUDFValue As String = NullToString(drUDF.Item("value"), "")
            Try
                ' Field IDs of zero or less and empty values are skipped; a repeated field ID
                ' throws and is swallowed, so the first value read is kept.
                If iUDFKey > 0 AndAlso Not String.IsNullOrEmpty(sUDFValue) Then htUDFs.Add(iUDFKey, sUDFValue)
            Catch ex As Exception
                ' Ignore any duplicate key exceptions, each key only
                ' needs to be saved once.
            End Try

            ' Save the custom fields
            If htUDFs IsNot Nothing AndAlso htUDFs.Count > 0 AndAlso Not dictBadgeUDFs.ContainsKey(sBKey) Then
                dictBadgeUDFs.Add(sBKey, htUDFs)
            End If

        Next

    End Sub

#End Region

End Class
