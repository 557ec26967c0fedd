' Works out custom access level assignments from badge custom field values, compares them with the
' existing group-user assignments, and sends the differences to OnGuard. NORRELIXHandleAssignments
' loads groups, UDF definitions and per-badge UDF values, then hands them to
' NORRELIXGetAssignmentsFromBadges. That method splits the result into new assignments and stale
' ones, and edits the caller's list of all group users in place. NORRELIXSendAssignmentsToOnguard
' posts the new list and deletes the stale list. NORRELIXUpdateAssignmentsFromSE runs the same
' comparison for a single changed user or badge set, and GetOpenAccessOrWMIData reads a table
' through OpenAccess or WMI.
Imports System.Data.Common
Imports System.Net.Http
Imports Ralvaria.Models
Imports Ralvaria.Forms
Imports Ralvaria.Utilities.modGeneral
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Newtonsoft.Json
Imports DataManagerBase
Imports Ralvaria.Models.modXPEModelDataTypes
Imports System.Runtime.InteropServices

Partial Public Class OnGuardDataManager
  Inherits cBaseDataManager

#Region "NORRELIX Assignment Support"
  ''' <summary>
  ''' Builds the full set of assignments the badges should have now. Any of those whose external ID
  ''' is unknown becomes new, and every known assignment no longer produced becomes old. The
  ''' caller's lstAllGroupsUsers then ends up as the post-sync picture.
  ''' </summary>
  Private Sub NORRELIXGetAssignmentsFromBadges(dictBadges As Dictionary(Of Integer, BadgeData), dictBadgeUDFs As Dictionary(Of Integer, Hashtable),
                                          ByRef lstCurrentGUData As List(Of GroupUserData), ByRef lstAllGroupsUsers As List(Of BaseData),
                                          ByRef lstNewGUData As List(Of GroupUserData), ByRef lstOldGUData As List(Of GroupUserData),
                                          hsetAllGroupsUsersExternalIDs As HashSet(Of String), lstGroups As List(Of GroupData),
                                          lstGroupIDs As Integer(), lstUDFs As List(Of UDFData))
    Dim iCount As Integer = 0
    Dim iBadgeCount As Integer = dictBadges.Count

    For Each badge As BadgeData In dictBadges.Values
      Dim lstAssignments As List(Of GroupUserData) = Nothing

      ' Only badges with an empty invalid value and loaded UDF values produce assignments. An
      ' invalidated badge yields none, so its existing assignments fall into the old list further
      ' down.
      If (String.IsNullOrEmpty(badge.invalid) AndAlso dictBadgeUDFs.ContainsKey(badge.external_id)) Then
        lstAssignments = NORRELIXGetAssignmentsForUserOrBadge(badge, Nothing, lstGroups, badge.external_id, lstUDFs, dictBadgeUDFs(badge.external_id))
      End If

      If (lstAssignments IsNot Nothing) Then
        For Each gud As GroupUserData In lstAssignments
          lstCurrentGUData.Add(gud)
          ' An assignment counts as new only if its external ID is not blank and not yet known.
          ' Example: with "5:100" already known, a badge that yields "5:100" and "7:100" adds only
          ' "7:100" to lstNewGUData, although both go to lstCurrentGUData.
          If (Not String.IsNullOrWhiteSpace(gud.external_id) AndAlso Not hsetAllGroupsUsersExternalIDs.Contains(gud.external_id)) Then
            lstNewGUData.Add(gud)
          End If
        Next
      End If

      iCount += 1

      ' Progress is logged every 10000 badges, so large runs show progress without flooding the
      ' log.
      If (iCount Mod 10000 = 0) Then
        RaiseLoggedEvent("Access Levels Set for " & iCount & " / " & iBadgeCount & " badges.", LOG_TYPE.INFORMATION)
      End If
    Next

    RaiseLoggedEvent("Finished getting assignments for " & iCount & " badges.", LOG_TYPE.INFORMATION)

    ' Collects the current IDs into a set, so each existing assignment below is checked with one
    ' hash lookup rather than a scan of the list.
    Dim hsetCurrentGUDataEIDs As HashSet(Of String) = New HashSet(Of String)(lstCurrentGUData.Where(Function(x) Not String.IsNullOrWhiteSpace(x.external_id)).Select(Function(x) x.external_id))
    ' Works on a separate list, because lstAllGroupsUsers itself is changed inside the loop.
    Dim lstOldGUDataBD As List(Of BaseData) = lstAllGroupsUsers.Where(Function(x) Not hsetCurrentGUDataEIDs.Contains(x.external_id)).ToList
    iBadgeCount = lstOldGUDataBD.Count
    iCount = 0

    For Each oldGUData As BaseData In lstOldGUDataBD
      ' Entries with a blank external ID never match the set, so they are kept in
      ' lstAllGroupsUsers and are never queued for removal.
      If (Not String.IsNullOrWhiteSpace(oldGUData.external_id) AndAlso Not hsetCurrentGUDataEIDs.Contains(oldGUData.external_id)) Then
        lstOldGUData.Add(oldGUData)
        ' The stale entry is dropped from the shared list so that list matches what OnGuard will
        ' hold after the deletions are sent.
        lstAllGroupsUsers.Remove(oldGUData)
      End If
      iCount += 1
      If (iCount Mod 10000 = 0) Then
        RaiseLoggedEvent("Validated " & iCount & " / " & iBadgeCount & " existing assignments.", LOG_TYPE.INFORMATION)
      End If
    Next

    RaiseLoggedEvent("Finishged validating existing assignments.", LOG_TYPE.INFORMATION)

    ' New assignments are appended only after the stale check, so that check scans only entries
    ' that existed beforehand.
    If (lstNewGUData.Count > 0) Then
      lstAllGroupsUsers.AddRange(lstNewGUData)
    End If
  End Sub

  ''' <summary>
  ''' Both ByRef output lists are replaced with empty lists first, so the caller gets usable lists
  ''' even when the method returns early or fails.
  ''' </summary>
  Private Function NORRELIXHandleAssignments(ByRef lstAllGroupsUsers As List(Of BaseData), ByRef lstNORRELIXNewGroupUserData As List(Of GroupUserData), ByRef lstNORRELIXGroupUsersToRemove As List(Of GroupUserData),
                                        hsetAllGroupsUsersExternalIDs As HashSet(Of String), conn As DbConnection, ByRef sErr As String) As Boolean
    Dim blnRet As Boolean = True

    lstNORRELIXNewGroupUserData = New List(Of GroupUserData)
    lstNORRELIXGroupUsersToRemove = New List(Of GroupUserData)

    Dim arrGroupIDs() As Integer = Nothing
    Dim dictBadges As Dictionary(Of Integer, BadgeData) = New Dictionary(Of Integer, BadgeData)
    Dim dictBadgeUDFs As Dictionary(Of Integer, Hashtable) = New Dictionary(Of Integer, Hashtable)
    RaiseLoggedEvent("Beginning Custom Access Level Assignments for NORRELIX", LOG_TYPE.INFORMATION)

    Try
      Dim lstGroups As List(Of GroupData) = NORRELIXGetGroups(conn, sErr, arrGroupIDs)

      ' Having no groups, or no UDFs further down, means there is nothing to assign. This returns
      ' True with empty lists, not an error.
      If (lstGroups Is Nothing OrElse lstGroups.Count = 0) Then
        Return blnRet
      End If

      Dim lstUDFs As List(Of UDFData) = NORRELIXGetUDFs(conn, sErr)

      If (lstUDFs Is Nothing OrElse lstUDFs.Count = 0) Then
        Return blnRet
      End If

      ' Fills dictBadges and dictBadgeUDFs, both keyed by badge external ID. That key is what
      ' NORRELIXGetAssignmentsFromBadges uses to pair each badge with its field values.
      NORRELIXGetBadgeUDFs(dictBadges, dictBadgeUDFs, conn, sErr, Nothing)
      Dim lstCurrentGUData As List(Of GroupUserData) = New List(Of GroupUserData)

      NORRELIXGetAssignmentsFromBadges(dictBadges, dictBadgeUDFs, lstCurrentGUData, lstAllGroupsUsers, lstNORRELIXNewGroupUserData, lstNORRELIXGroupUsersToRemove,
                                  hsetAllGroupsUsersExternalIDs, lstGroups, arrGroupIDs, lstUDFs)
    Catch ex As Exception
      ' Any exception in loading or diffing becomes a False result, with the message in sErr for
      ' the caller to report.
      blnRet = False
      sErr = "Exception in NORRELIXHandleAssignments: " & GetExceptionText(ex, 25)
    End Try

    Return blnRet
  End Function

  ''' <summary>
  ''' Returns False if any send or delete reports RESULT_ERROR, or if anything throws.
  ''' </summary>
  Private Function NORRELIXSendAssignmentsToOnguard(lstNORRELIXNewGroupUserData As List(Of GroupUserData), lstNORRELIXGroupUsersToRemove As List(Of GroupUserData)) As Boolean
    Dim blnRet As Boolean = True

    Try
      Dim sVal As String = ""
      Dim iActCnt As Integer = 0
      Dim iDeActCnt As Integer = 0

      If (lstNORRELIXNewGroupUserData IsNot Nothing AndAlso lstNORRELIXNewGroupUserData.Count > 0) Then
        RaiseLoggedEvent("Adding " & lstNORRELIXNewGroupUserData.Count & " new access level assignments.", LOG_TYPE.INFORMATION)

        For Each gud As GroupUserData In lstNORRELIXNewGroupUserData
          ' The external ID must have the form group:badge. Index 0 goes out as the group ID and
          ' index 1 as the badge ID. An ID without a colon throws at arrEID(1), and the outer
          ' Catch turns that into False.
          Dim arrEID() As String = gud.external_id.Split(":"c)
          Dim objHT As Hashtable = New Hashtable
          objHT("group_external_id") = arrEID(0)
          objHT("badge_external_id") = arrEID(1)
          Dim eResult As ACTIVITY_RESULT = m_cOpenAccess.SendXPEObjectToOnguard("Lnl_AccessLevelAssignment", gud, objHT, sVal, HttpMethod.Post)
          ' A hard error stops the remaining additions. The removal block below still runs,
          ' because Exit For leaves only this loop.
          If (eResult = ACTIVITY_RESULT.RESULT_ERROR) Then
            RaiseLoggedEvent("Error in sending access level assignment to Onguard: " & sVal, LOG_TYPE.ERROR)
            blnRet = False
            Exit For
          ElseIf (eResult = ACTIVITY_RESULT.RESULT_SENT_CONFIG) Then
            RaiseLoggedEvent("Error sending access level due to invalid Access Level (" & arrEID(0) & ") or badgekey (" & arrEID(1) & "): " & sVal, LOG_TYPE.ERROR)
          Else
            iActCnt += 1
            If (iActCnt Mod LOG_PRINT_COUNT = 0) Then
              RaiseLoggedEvent("Added " & iActCnt & " / " & lstNORRELIXNewGroupUserData.Count & " new access level assignments.", LOG_TYPE.INFORMATION)
            End If
          End If
        Next

        If (iActCnt > 0) Then
          RaiseLoggedEvent("Added " & iActCnt & " / " & lstNORRELIXNewGroupUserData.Count & " new access level assignments.", LOG_TYPE.INFORMATION)
        End If
      End If

      ' Removals are attempted even if additions stopped early.
      If (lstNORRELIXGroupUsersToRemove IsNot Nothing AndAlso lstNORRELIXGroupUsersToRemove.Count > 0) Then
        For Each gud As GroupUserData In lstNORRELIXGroupUsersToRemove
          Dim arrEID() As String = gud.external_id.Split(":"c)
          Dim objHT As Hashtable = New Hashtable
          objHT("group_external_id") = arrEID(0)
          objHT("badge_external_id") = arrEID(1)
          Dim eResult As ACTIVITY_RESULT = m_cOpenAccess.SendXPEObjectToOnguard("Lnl_AccessLevelAssignment", gud, objHT, sVal, HttpMethod.Delete)
          ' Only RESULT_ERROR stops the deletions. Every other result is counted as a successful
          ' removal.
          If (eResult = ACTIVITY_RESULT.RESULT_ERROR) Then
            RaiseLoggedEvent("Error in deleting access level assignment from Onguard: " & sVal, LOG_TYPE.ERROR)
            blnRet = False
            Exit For
          Else
            iDeActCnt += 1
            If (iDeActCnt Mod LOG_PRINT_COUNT = 0) Then
              RaiseLoggedEvent("Removed " & iDeActCnt & " / " & lstNORRELIXGroupUsersToRemove.Count & " existing access level assignments.", LOG_TYPE.INFORMATION)
            End If
          End If
        Next

        If (iDeActCnt > 0) Then
          RaiseLoggedEvent("Removed " & iDeActCnt & " / " & lstNORRELIXGroupUsersToRemove.Count & " existing access level assignments.", LOG_TYPE.INFORMATION)
        End If
      End If
    Catch ex As Exception
      RaiseLoggedEvent("Exception in sending access level assignment to Onguard: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
      blnRet = False
    End Try

    Return blnRet
  End Function

  ''' <summary>
  ''' Handles one save. lstBD may hold badges and a user, and the last UserData found is the one
  ''' used. Assignments built from the new custom fields are compared with those built from oldUD,
  ''' and only the differences are written back to lstBD and OnGuard.
  ''' </summary>
  Private Function NORRELIXUpdateAssignmentsFromSE(lstBD As List(Of BaseData), htCustomFields As Hashtable, oldUD As BaseData,
                                              Optional lstGroupData As List(Of GroupData) = Nothing, Optional lstUDFData As List(Of UDFData) = Nothing) As Boolean
    Dim blnRet As Boolean = True
    Dim sErr As String = ""
    Dim lstBadgeData As List(Of BaseData) = New List(Of BaseData)

    Dim conn As DbConnection = Nothing
    Dim badgeUD As UserData = Nothing
    Try
      ' The connection is opened before the input checks, so even the early Returns depend on the
      ' Finally block to close it.
      conn = g_dbConn.CreateDbConnection("") : conn.Open()

      If (lstBD Is Nothing OrElse lstBD.Count = 0) Then Return False

      For Each bd As BaseData In lstBD
        If (TypeOf bd Is BadgeData) Then
          lstBadgeData.Add(bd)
        ElseIf (TypeOf bd Is UserData) Then
          badgeUD = bd
        End If
      Next

      ' With no new custom fields and no user record, there is nothing to compare, so the method
      ' counts as a success.
      If (htCustomFields Is Nothing AndAlso badgeUD Is Nothing) Then Return True

      Dim arrGroupIDs() As Integer = Nothing
      Dim lstAddGUData As List(Of GroupUserData) = New List(Of GroupUserData)
      Dim lstNewGUData As List(Of GroupUserData) = New List(Of GroupUserData)
      Dim lstRemoveGUDataEID As List(Of GroupUserData) = New List(Of GroupUserData)
      Dim lstSendRemoveGUDataEID As List(Of GroupUserData) = New List(Of GroupUserData)
      ' Groups and UDFs passed in by the caller are reused. The database is queried only when an
      ' argument is Nothing.
      Dim lstGroups As List(Of GroupData) = If(lstGroupData, NORRELIXGetGroups(conn, sErr, arrGroupIDs))
      Dim lstUDFs As List(Of UDFData) = If(lstUDFData, NORRELIXGetUDFs(conn, sErr))

      ' A user change with no badges in the batch loads that user's non-deleted badges that have
      ' an external ID. Single quotes are doubled so the ID stays a valid SQL literal.
      If (badgeUD IsNot Nothing AndAlso lstBadgeData.Count = 0) Then
        Dim rowsBadge As DataRowCollection = g_dbConn.GetDataRowsBySQL("
          SELECT b.external_id, invalid, u.id AS user_id 
          FROM badges b INNER JOIN users u ON u.id = b.user_id 
          WHERE u.external_id = '" & Replace(badgeUD.external_id, "'", "''") & "' AND b.external_id IS NOT NULL 
          AND b.deleted_at IS NULL AND u.deleted_at IS NULL", conn, Nothing, sErr)

        For Each rowBadge As DataRow In rowsBadge
          Dim bd As New BadgeData With {.external_id = NullToString(rowBadge("external_id"), ""),
                                        .invalid = NullToString(rowBadge("invalid"), ""),
                                        .user_id = NullToInteger(rowBadge("user_id"), -1)}
          lstBadgeData.Add(bd)
        Next
      End If

      For Each badge As BadgeData In lstBadgeData
        If (String.IsNullOrWhiteSpace(badge.invalid)) Then
          ' Target assignments come only from valid badges. The explicit htCustomFields is used if
          ' given, otherwise the user's own custom fields.
          lstAddGUData.AddRange(NORRELIXGetAssignmentsForUserOrBadge(badge, Nothing, lstGroups, badge.external_id,
                                                    lstUDFs, If(htCustomFields, badgeUD.htCustomFields)))
        End If

        ' The previous state is computed from oldUD for every badge, valid or not, so an
        ' invalidated badge's assignments show up only here and are removed below.
        lstNewGUData.AddRange(NORRELIXGetAssignmentsForUserOrBadge(Nothing, oldUD, lstGroups, badge.external_id,
                                                             lstUDFs, If(htCustomFields, CType(oldUD, UserData).htCustomFields)))
      Next

      If (lstAddGUData.Count > 0) Then lstBD.AddRange(lstAddGUData)

      For Each gud As GroupUserData In lstAddGUData
        ' An assignment without a user ID gets a user_id dependency on the user record, which
        ' links it to that user once the user is saved.
        If (gud.user_id <= 0 AndAlso badgeUD IsNot Nothing) Then
          badgeUD.lstDependencies.Add(New BaseDataDependency("user_id", gud, ""))
        End If
        ' Additions are the assignments in the target set but not the previous one. Example:
        ' previous {5:100} and target {5:100, 7:100} sends only 7:100; despite its name,
        ' lstSendRemoveGUDataEID holds additions.
        If (Not lstNewGUData.Any(Function(x) x.GetUniqueKey.Equals(gud.GetUniqueKey))) Then
          lstSendRemoveGUDataEID.Add(gud)
        End If
      Next

      For Each gud As GroupUserData In lstNewGUData
        If (Not lstAddGUData.Any(Function(x) x.GetUniqueKey.Equals(gud.GetUniqueKey))) Then
          ' A stale assignment is written back as a marker that has only its external ID and a
          ' deleted_at set to the current UTC time, and is also queued for deletion in OnGuard.
          lstBD.Add(New GroupUserData With {.external_id = gud.external_id, .deleted_at = CStr(DateTime.UtcNow)})
          lstRemoveGUDataEID.Add(gud)
        End If
      Next

      blnRet = NORRELIXSendAssignmentsToOnguard(lstSendRemoveGUDataEID, lstRemoveGUDataEID)

    Catch ex As Exception
      blnRet = False
      RaiseLoggedEvent("Exception in NORRELIXUpdateAssignmentsFromSE: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
    Finally
      ' Runs on every path, including the early Returns and exceptions, so the connection opened
      ' above is always closed and disposed.
      If (conn IsNot Nothing) Then
        If (conn.State <> ConnectionState.Closed) Then conn.Close()
        conn.Dispose() : conn = Nothing
      End If
    End Try

    Return blnRet
  End Function
#End Region

  ''' <summary>
  ''' Builds the SELECT text for logging and for WMI. The OpenAccess path instead takes the table
  ''' name and filter separately, with the configured page size.
  ''' </summary>
  Private Function GetOpenAccessOrWMIData(sTableName As String, sWhere As String, ByRef coll As Object, ByRef sErr As String) As Boolean
    Dim sQuery As String = "SELECT * FROM " & sTableName
    If (Not String.IsNullOrEmpty(sWhere)) Then sQuery &= " WHERE " & sWhere
    RaiseLoggedEvent("Management Query: " & sQuery, LOG_TYPE.INFORMATION)

    Dim blnRet As Boolean = False
    Try
      If (m_bUseOpenAccess) Then
        blnRet = GetOpenAccessData(sTableName, True, coll, 1, m_iPageSize, "", -1, sWhere, "1.0")
      Else
        Dim scope As System.Management.ManagementScope = TestScopeConnect(sErr)

        ' A failed WMI scope is logged and returns False, leaving coll unchanged.
        If (scope Is Nothing) Then
          RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sErr, LOG_TYPE.ERROR)
          blnRet = False
        End If

        If (scope Is Nothing) Then
          Return blnRet
        End If

        Dim searchProcedure = New System.Management.ManagementObjectSearcher(scope, New System.Management.ObjectQuery(sQuery))
        coll = searchProcedure.Get()
        blnRet = True
      End If
    Catch ex As Exception
      blnRet = False
      sErr = GetExceptionText(ex, 25)
    End Try

    ' A success also requires a non-Nothing collection, so a query that returns nothing still
    ' reports False.
    If (blnRet) Then blnRet = (coll IsNot Nothing)

    Return blnRet
  End Function

End Class
