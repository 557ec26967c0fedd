' Reads badges, badge types, watch lists and companies from the access-control source and raises
' update and removal events for the local store. Badges come from one of two paths. The OpenAccess
' path runs GetBadgesForUpdateOpenAccess, whose result goes to ApplyOpenAccessBadgeChanges; the
' two share the per-sync failure flag. The other path is WMI queries against Lnl_Badge in
' UpdateBadgesDataConduit. Both paths first build lookup tables from local rows: badge type
' external ids to local ids, and status ids to names. Remote records are then mapped through
' OnGuardMapBadge. Removals come from GetDeletedRecords comparing the fetched set with the stored
' table, and removal events are gated on the fetch succeeding.
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Net.Http
Imports System.Text
Imports SP = Ralvaria.Models.StringProcessing
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Newtonsoft.Json
Imports System.Management
Imports DataManagerBase
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.InteropServices

Partial Public Class OnGuardDataManager
	Inherits cBaseDataManager


#Region "Member Variables "

	''' <summary>
	''' Sortable local timestamp without an offset. The "zzz" offset is appended separately when the
	''' DEACTIVATE filter is built.
	''' </summary>
	Private Const ISO_8601_FORMAT As String = "yyyy-MM-ddTHH:mm:ss"

#End Region ' Member Variables

#Region "Business Logic"
	''' <summary>
	''' Returns mapped badges from OpenAccess, or an empty list when m_bUseOpenAccess is off.
	''' htUserIDs is passed straight to the mapper. After an exception, the badges mapped so far are
	''' still returned, but the failure flag is cleared.
	''' </summary>
	Private Function GetBadgesForUpdateOpenAccess(syncType As SyncTypes, htUserIDs As Hashtable) As List(Of BaseData)
		Dim lstBadges As New List(Of BaseData) ' Return value

		' Need ID translation to delete
		Dim lstGroups As New List(Of BaseData)
		' Used for calculating deletes.  Not actually exported though.
		Dim lstCredentials As New List(Of BaseData)
		Dim htBadgeTypeId As New Hashtable
		Dim htBadgeStatus As New Hashtable


		Dim connTempTables As DbConnection = Nothing
		Dim managementObjects As List(Of ManagementObject) = New List(Of ManagementObject)()

		Try
			' This connection serves only the two local lookups and is closed right after them.
			' The Finally block repeats the close for the case where a lookup throws.
			connTempTables = g_dbConn.CreateDbConnection("")
			connTempTables.Open()

			Dim drBadgeTypes As DataRowCollection = g_dbConn.GetDataRowsBySQL("SELECT id,external_id FROM badge_types WHERE deleted_at IS NULL and external_id IS NOT NULL and external_id <> ''", connTempTables, Nothing, "")
			For Each drCurr As DataRow In drBadgeTypes
				' Keys have the DM prefix stripped so they line up with the remote TYPE ids. A
				' later row with the same stripped key overwrites the earlier one.
				htBadgeTypeId(RemoveDMPrefix(NullToString(drCurr.Item("external_id"), ""))) = drCurr.Item("id")
			Next

			Dim drStatus As DataRowCollection = g_dbConn.GetDataRowsBySQL("SELECT * FROM Lnl_BadgeStatus", connTempTables, Nothing, "")
			For Each drCurr As DataRow In drStatus
				' Status ids are keyed as strings; the mapper receives the whole table.
				htBadgeStatus(NullToString(drCurr.Item("ID"), "")) = drCurr.Item("NAME")
			Next

			If Not connTempTables Is Nothing Then
				If connTempTables.State = ConnectionState.Open Then
					connTempTables.Close()
				End If
				connTempTables.Dispose()
				connTempTables = Nothing
			End If


			If m_bUseOpenAccess Then
				' The sync is marked failure-free before reading and is cleared when no badge
				' pages come back or a page cannot be read. ApplyOpenAccessBadgeChanges then skips
				' user mapping and deletion detection for that empty or partial result.
				Me.setNoSyncFailures(syncType, True)

				Dim sbAccessParameters As StringBuilder = New StringBuilder()

				' When no filter option is set, the builder stays empty and an empty filter string
				' is sent.
				If (m_bFilterActiveCardholders = True OrElse m_bFilterExpiredCardholders = True OrElse m_lstBadgeTypeFilter.Count > 0) Then

					If (m_bFilterActiveCardholders = True) Then
						sbAccessParameters.Append("STATUS = 1")
					End If
					If (m_bFilterExpiredCardholders = True) Then
						If (m_bFilterActiveCardholders = True) Then
							sbAccessParameters.Append(" AND")
						End If
						Dim dateMinimumDisplayDate As DateTime = Now.AddDays(-1 * m_iFilterExpiredCardholdersDays)
						' Keeps badges whose deactivation is later than N days ago, so
						' recently expired badges are still imported. With
						' m_iFilterExpiredCardholdersDays = 30, a badge deactivated 10 days
						' ago passes. The local time is followed by the UTC offset as
						' +hh:mm or -hh:mm.
						sbAccessParameters.Append(String.Format(" DEACTIVATE > ""{0}{1}""", dateMinimumDisplayDate.ToString(ISO_8601_FORMAT), dateMinimumDisplayDate.ToString("zzz")))
					End If

					If (m_lstBadgeTypeFilter.Count > 0) Then
						' Spacing differs per clause. " AND" after "STATUS = 1" needs no trailing
						' space because the DEACTIVATE clause starts with one.
						If (m_bFilterActiveCardholders = True OrElse m_bFilterExpiredCardholders = True) Then
							sbAccessParameters.Append(" AND ")
						End If
						' Builds a parenthesised TYPE clause. For filter {3,5}, include mode gives
						' "(TYPE=3 OR TYPE=5 OR ". Exclude mode gives "(TYPE<>3 AND TYPE<>5 AND ".
						Dim badgeTypeSqlClause As String = "("
						Dim conditionalEqualityCheck As String = If(m_bExcludeSelectedBadgeTypes, "<>", "=")

						Dim conditionalAppend As String = If(m_bExcludeSelectedBadgeTypes, " AND ", " OR ")
						For Each lnlBadgeType As Integer In m_lstBadgeTypeFilter
							badgeTypeSqlClause &= "TYPE" & conditionalEqualityCheck & CType(lnlBadgeType, String) & conditionalAppend
						Next

						' Trims the final joiner: 4 characters for " OR " and 5 for " AND ". The
						' example becomes "(TYPE=3 OR TYPE=5)" or "(TYPE<>3 AND TYPE<>5)".
						If Not String.IsNullOrEmpty(badgeTypeSqlClause) Then badgeTypeSqlClause = badgeTypeSqlClause.Substring(0, badgeTypeSqlClause.Length - If(m_bExcludeSelectedBadgeTypes, 5, 4)) & ")"
						sbAccessParameters.Append(String.Format(badgeTypeSqlClause))
					End If



				End If

				' Each queued string holds one JSON result, which is parsed into a DataTable
				' below.
				Dim alBadges As ConcurrentQueue(Of String) = GetOpenAccessDataMultiThreaded("Lnl_Badge", True, 1, m_iPageSize, "", -1, sbAccessParameters.ToString(), syncType)

				If Not (alBadges Is Nothing) AndAlso (alBadges.Count > 0) Then
					Dim sBadge As String = String.Empty


					For Each existingItem In alBadges
						alBadges.TryDequeue(sBadge)
						If sBadge IsNot "" Then
							' Every row becomes a badge through OnGuardMapBadge, using the
							' caller's user map and the two lookups built above.
							Dim dtBadges As DataTable = ParseOpenAccessJSONItemList("lnl_badge", sBadge)
							For Each dr As Object In dtBadges.Rows
								lstBadges.Add(OnGuardMapBadge(dr, htUserIDs, htBadgeTypeId, htBadgeStatus, "", False))
								' Progress is logged at counts 1, 5001, 10001 and so on.
								If lstBadges.Count Mod 5000 = 1 Then RaiseLoggedEvent("Mapping Lnl_Badge " & lstBadges.Count, Logging.LOG_TYPE.INFORMATION)
							Next
						End If
					Next

				Else

					' A null or empty queue counts as a failed read, so
					' ApplyOpenAccessBadgeChanges will not treat the empty list as complete.
					Me.setNoSyncFailures(syncType, False)
				End If
			End If

		Catch ex As Exception
			' Any badges already mapped stay in lstBadges. Clearing the flag keeps them from
			' driving deletions.
			RaiseLoggedEvent("UpdateBadges Exception: " & GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)
			Me.setNoSyncFailures(syncType, False)
		Finally
			If Not connTempTables Is Nothing Then
				If connTempTables.State = ConnectionState.Open Then
					connTempTables.Close()
				End If
				connTempTables.Dispose()
				connTempTables = Nothing
			End If
		End Try

		Return lstBadges
	End Function

	''' <summary>
	''' Items must be BadgeData for the casts in the loops. RaiseBadgesUpdated fires even when the
	''' flag is false, so partial results are still applied as updates. Only user mapping and
	''' removal depend on the flag. The return value is the flag as read at entry.
	''' </summary>
	Private Function ApplyOpenAccessBadgeChanges(syncType As SyncTypes, lstBadges As List(Of BaseData)) As Boolean
		Dim bContinue As Boolean = GetNoSyncFailures(syncType)
		If (bContinue AndAlso (Not lstBadges Is Nothing)) Then
			Dim bBadgeNeedsUserIDMapping As Boolean = False

			For Each pd As BadgeData In lstBadges
				' A user_id of zero or less marks a badge whose cardholder was not resolved during
				' mapping. One such badge is enough to load the users mapping once for the whole
				' list.
				If pd.user_id <= 0 Then
					bBadgeNeedsUserIDMapping = True
					Exit For
				End If
			Next

			If (bBadgeNeedsUserIDMapping) Then
				Dim htUserIDs As Hashtable = GetTableMappingsIntoHashTable("users", "external_id", False, Nothing, Nothing)
				For Each pd As BadgeData In lstBadges
					' external_data_2 is the lookup key into users.external_id. Badges with no
					' match keep their unresolved id.
					If pd.user_id <= 0 AndAlso htUserIDs.ContainsKey(pd.external_data_2) Then
						pd.user_id = CType(htUserIDs(pd.external_data_2), Integer)
					End If
				Next
			End If
		End If

		Dim lstBadgesRemoved As New List(Of BaseData)

		If (bContinue AndAlso m_bEnableDeleteRecords) Then
			' Deletion detection needs both a complete fetch and deletes enabled.
			lstBadgesRemoved = Me.GetDeletedRecords("badges", lstBadges, True, Nothing)

			If (bContinue AndAlso lstBadgesRemoved.Count > 0) Then
				RaiseBadgesRemoved(lstBadgesRemoved)
			End If
		End If

		' New ids
		If lstBadges.Count > 0 Then
			RaiseBadgesUpdated(lstBadges)
		End If

		Return bContinue
	End Function


	''' <summary>
	''' Reads badges over WMI and raises RaiseBadgesUpdated once per batch. sPartialSyncTimeStamp is
	''' used only to suppress deletion detection when it is non-empty. Returns False when the WMI
	''' scope cannot be created or an exception occurs.
	''' </summary>
	Private Function UpdateBadgesDataConduit(syncType As SyncTypes, Optional ByVal sPartialSyncTimeStamp As String = "") As Boolean

		Dim bContinue As Boolean = True
		Dim strQuery As String = "SELECT * FROM Lnl_Badge"
		RaiseLoggedEvent("Management Query: " & strQuery, Logging.LOG_TYPE.DEBUG)

		Dim sNiceError As String = ""

		Dim lstBadges As New List(Of BaseData)
		Dim lstBadgesUpdated As New List(Of BaseData)
		Dim lstBadgesRemoved As New List(Of BaseData)


		' Need ID translation to delete
		Dim htUserIDs As New Hashtable
		Dim htGroupIds As New Hashtable
		Dim htBadgeTypeId As New Hashtable
		Dim htBadgeStatus As New Hashtable


		Dim connTempTables As DbConnection = Nothing
		Dim managementObjects As List(Of ManagementObject) = New List(Of ManagementObject)()
		' Start of the current BADGEKEY window when m_bLargeUserData is on. It advances by
		' m_LargeDataStepSize every pass, whether or not the window held rows.
		Dim dLargeDataStart As Integer = 0
		Dim dataMngrObjs As Object
		Dim iLargeDataFailureCount As Integer = 0
		Dim failLoop As Integer = 0
		Dim badgeCount As Integer = 0
		Try
			connTempTables = g_dbConn.CreateDbConnection("")
			connTempTables.Open()

			Dim drUsers As DataRowCollection = g_dbConn.GetDataRowsBySQL("SELECT id,external_id FROM users WHERE deleted_at IS NULL and external_id IS NOT NULL and external_id <> ''", connTempTables, Nothing, "")
			For Each drCurr As DataRow In drUsers
				htUserIDs(RemoveDMPrefix(NullToString(drCurr.Item("external_id"), ""))) = drCurr.Item("id")
			Next

			Dim drBadgeTypes As DataRowCollection = g_dbConn.GetDataRowsBySQL("SELECT id,external_id FROM badge_types WHERE deleted_at IS NULL and external_id IS NOT NULL and external_id <> ''", connTempTables, Nothing, "")
			For Each drCurr As DataRow In drBadgeTypes
				htBadgeTypeId(RemoveDMPrefix(NullToString(drCurr.Item("external_id"), ""))) = drCurr.Item("id")
			Next

			Dim drStatus As DataRowCollection = g_dbConn.GetDataRowsBySQL("SELECT * FROM Lnl_BadgeStatus", connTempTables, Nothing, "")
			For Each drCurr As DataRow In drStatus
				htBadgeStatus(NullToString(drCurr.Item("ID"), "")) = drCurr.Item("NAME")
			Next

			If Not connTempTables Is Nothing Then
				If connTempTables.State = ConnectionState.Open Then
					connTempTables.Close()
				End If
				connTempTables.Dispose()
				connTempTables = Nothing
			End If


			Do
				Dim bLargeDataContinue As Boolean = False

				If (m_bLargeUserData) Then
					' With a step of 1000, the passes query BADGEKEY 0–999, then 1000–1999, and so
					' on. Without large-data mode, one unbounded query is made.
					strQuery = String.Format("SELECT * FROM Lnl_Badge WHERE BADGEKEY >= {0} AND BADGEKEY < {1}", dLargeDataStart, dLargeDataStart + m_LargeDataStepSize)
				Else
					strQuery = "SELECT * FROM Lnl_Badge"
				End If


				Dim searcherObj As ManagementObjectSearcher
				' A new scope is built for every window. A null scope returns False at once, which
				' skips deletion detection.
				Dim cScope As ManagementScope = TestScopeConnect(sNiceError)
				If cScope Is Nothing Then
					RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sNiceError, Logging.LOG_TYPE.ERROR)
					Return False
				Else
					searcherObj = New ManagementObjectSearcher(cScope, New ObjectQuery(strQuery))
					dataMngrObjs = searcherObj.Get()
					For Each mngObj As ManagementObject In dataMngrObjs
						bLargeDataContinue = True
						managementObjects.Add(mngObj)
						badgeCount = badgeCount + 1
						If badgeCount Mod 200 = 1 Then RaiseLoggedEvent("Lnl_Badge " & badgeCount, Logging.LOG_TYPE.INFORMATION)
					Next
				End If

				RaiseLoggedEvent("Lnl_Badge " & badgeCount, Logging.LOG_TYPE.INFORMATION)

				dLargeDataStart += m_LargeDataStepSize


				RaiseLoggedEvent("Large Badge Data Set.  There are " & lstBadges.Count & "Badge Records.", Logging.LOG_TYPE.INFORMATION)
				dataMngrObjs.Dispose()
				dataMngrObjs = Nothing

				searcherObj.Dispose()
				searcherObj = Nothing

				' failLoop counts consecutive empty windows and resets on any non-empty one. With
				' m_LargeDataFailureCount = 3, the loop stops after the fourth empty window in a
				' row, so gaps in BADGEKEY ranges are tolerated. Without large-data mode, one
				' empty result ends the loop.
				If bLargeDataContinue Then
					failLoop = 0
				Else
					failLoop = failLoop + 1
					RaiseLoggedEvent("Large Badge Data Set.  No Data Returned: " & failLoop, Logging.LOG_TYPE.INFORMATION)
					If Not (m_bLargeUserData) Then
						Exit Do
					Else
						If failLoop > m_LargeDataFailureCount Then
							Exit Do
						End If
						Continue Do
					End If
				End If

				' Objects are mapped only after the whole window is collected, and the list is
				' cleared afterwards so the next window starts empty.
				For Each mngObj As ManagementObject In managementObjects
					Dim pd As BaseData = OnGuardMapBadge(mngObj, htUserIDs, htBadgeTypeId, htBadgeStatus, "", True)
					If (Not pd Is Nothing) Then
						lstBadges.Add(pd)
						' lstBadgesUpdated keeps only external_id. It accumulates across all
						' windows and feeds deletion detection after the loop. lstBadges is
						' emptied after each batch event.
						Dim pdr = New BaseData()
						pdr.external_id = pd.external_id
						lstBadgesUpdated.Add(pdr)
						If lstBadges.Count Mod 1000 = 1 Then RaiseLoggedEvent("Mapping Lnl_Badge " & lstBadges.Count, Logging.LOG_TYPE.INFORMATION)
					End If
				Next

				If (managementObjects.Count > 0) Then
					managementObjects.Clear()
				End If

				If lstBadges.Count > 0 Then
					RaiseBadgesUpdated(lstBadges)
					lstBadges.Clear()
				End If
				' Without large-data mode, the loop ends after the first non-empty pass.
				If Not ((Me.m_bLargeUserData) AndAlso failLoop <= Me.m_LargeDataFailureCount) Then
					Exit Do
				End If
			Loop

		Catch ex As Exception
			RaiseLoggedEvent("UpdateBadgesDataConduIT Exception: " & GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)
			bContinue = False
		Finally
			If Not connTempTables Is Nothing Then
				If connTempTables.State = ConnectionState.Open Then
					connTempTables.Close()
				End If
				connTempTables.Dispose()
				connTempTables = Nothing
			End If
		End Try

		' Removals need the sync flag set, a full sync, deletes enabled, and no exception in the
		' loop.
		If (GetNoSyncFailures(syncType)) Then
			If (sPartialSyncTimeStamp = "" AndAlso m_bEnableDeleteRecords) Then
				lstBadgesRemoved = GetDeletedRecords("badges", lstBadgesUpdated, True, Nothing)

				If (bContinue AndAlso lstBadgesRemoved.Count > 0) Then
					RaiseBadgesRemoved(lstBadgesRemoved)
				End If
			End If
		End If


		' New ids
		If lstBadges.Count > 0 Then
			RaiseBadgesUpdated(lstBadges)
		End If

		Return bContinue
	End Function

	''' <summary>
	''' Uses the caller's open connection and does not close it. BadgeTypeClass 2, 3 and 4 set
	''' temporary, visitor and guest. Other values leave all three flags at their defaults.
	''' </summary>
	Private Function UpdateBadgeTypes(ByRef connTempTables As DbConnection) As Boolean

		Dim bContinue As Boolean = True
		Dim lstBadgeTypesRemoved As New List(Of BaseData)
		Dim lstBadgeTypes As New List(Of BaseData)
		Dim strQuery As String = "SELECT * FROM Lnl_BadgeType"
		RaiseLoggedEvent("DB Query:  " & strQuery, Logging.LOG_TYPE.DEBUG)
		Dim drBadgeTypes As DataRowCollection

		Try


			drBadgeTypes = g_dbConn.GetDataRowsBySQL(strQuery, connTempTables, Nothing, "")

			Dim goptBadgeType As BadgeTypeData

			For Each drCurr As DataRow In drBadgeTypes
				goptBadgeType = New BadgeTypeData()
				goptBadgeType.external_id = CType(drCurr.Item("ID"), String)
				goptBadgeType.name = NullToString(drCurr.Item("NAME"), "")

				Select Case drCurr.Item("BadgeTypeClass")
					Case 2
						goptBadgeType.temporary = True
					Case 3
						goptBadgeType.visitor = True
					Case 4
						goptBadgeType.guest = True
				End Select
				lstBadgeTypes.Add(goptBadgeType)

			Next

			' An empty source returns False before deletion detection, so no events are raised.
			If lstBadgeTypes.Count = 0 Then
				RaiseLoggedEvent("No Results Found in Lenel. Doing Nothing. ", Logging.LOG_TYPE.ERROR)
				Return False
			End If

			' Deletion detection runs inside the Try. If it throws, the removal list stays empty,
			' but the updates are still raised below.
			lstBadgeTypesRemoved = Me.GetDeletedRecords("badge_types", lstBadgeTypes, True, connTempTables)

		Catch ex As Exception
			bContinue = False
			RaiseLoggedEvent("Error in UpdateBadgeTypes: " & GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)
		End Try

		' New ids
		If lstBadgeTypes.Count > 0 Then
			RaiseBadgeTypesUpdated(lstBadgeTypes)
		End If

		If bContinue And lstBadgeTypesRemoved.Count > 0 Then
			RaiseBadgeTypesRemoved(lstBadgeTypesRemoved)
		End If

		Return bContinue
	End Function

	''' <summary>
	''' Unlike UpdateBadgeTypes, an empty Lnl_WATCH_LISTS result still reaches deletion detection.
	''' Null ID or NAME values become empty strings.
	''' </summary>
	Private Function UpdateWatchLists(ByRef connTempTables As DbConnection) As Boolean

		Dim bContinue As Boolean = True
		Dim lstWatchListsRemoved As New List(Of BaseData)
		Dim lstWatchLists As New List(Of BaseData)

		Try
			' Build off int to watchlist name
			Dim strQuery As String = "SELECT * FROM Lnl_WATCH_LISTS"
			RaiseLoggedEvent("DB Query:  " & strQuery, Logging.LOG_TYPE.DEBUG)
			Dim drWatchList As DataRowCollection

			drWatchList = g_dbConn.GetDataRowsBySQL(strQuery, connTempTables, Nothing, "")

			Dim goptWatchList As WatchListData

			For Each drCurr As DataRow In drWatchList
				goptWatchList = New WatchListData()
				goptWatchList.external_id = NullToString(drCurr.Item("ID"), "")
				goptWatchList.name = NullToString(drCurr.Item("NAME"), "")
				lstWatchLists.Add(goptWatchList)
			Next

			lstWatchListsRemoved = Me.GetDeletedRecords("watch_lists", lstWatchLists, True, connTempTables)

		Catch ex As Exception
			RaiseLoggedEvent("UpdateWatchLists Exception: " & GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)
			bContinue = False
		End Try

		' New ids
		If lstWatchLists.Count > 0 Then
			RaiseWatchListsUpdated(lstWatchLists)
		End If

		If bContinue And lstWatchListsRemoved.Count > 0 Then
			RaiseWatchListsRemoved(lstWatchListsRemoved)
		End If

		Return bContinue
	End Function

	''' <summary>
	''' Uses the caller's connection, like the other lookup updates. A null ID or NAME fails in the
	''' CType conversion. The Catch turns that into a False return with no removal event, though
	''' companies read before the failure are still raised as updates.
	''' </summary>
	Private Function UpdateCompanies(ByRef connTempTables As DbConnection) As Boolean

		Dim bContinue As Boolean = True
		Dim lstCompaniesRemoved As New List(Of BaseData)
		Dim lstCompanies As New List(Of BaseData)

		Try
			Dim strQuery As String = "SELECT * FROM Lnl_COMPANIES"
			RaiseLoggedEvent("DB Query:  " & strQuery, Logging.LOG_TYPE.DEBUG)
			Dim drCompanies As DataRowCollection

			drCompanies = g_dbConn.GetDataRowsBySQL(strQuery, connTempTables, Nothing, "")

			Dim goptCompany As CompanyData

			For Each drCurr As DataRow In drCompanies
				goptCompany = New CompanyData()
				goptCompany.external_id = CType(drCurr.Item("ID"), String)
				goptCompany.name = CType(drCurr.Item("NAME"), String)
				lstCompanies.Add(goptCompany)
			Next

			' Compares the companies just read with the stored companies table to find the ones to
			' remove.
			lstCompaniesRemoved = Me.GetDeletedRecords("companies", lstCompanies, True, connTempTables)

		Catch ex As Exception
			RaiseLoggedEvent("Exception: " & ex.Message, Logging.LOG_TYPE.ERROR)
			bContinue = False
		End Try

		' New ids
		If lstCompanies.Count > 0 Then
			RaiseCompaniesUpdated(lstCompanies)
		End If

		If bContinue And lstCompaniesRemoved.Count > 0 Then
			RaiseCompaniesRemoved(lstCompaniesRemoved)
		End If

		Return bContinue
	End Function

#End Region ' Business Logic

End Class
