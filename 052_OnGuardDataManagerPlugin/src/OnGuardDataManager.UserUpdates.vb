' Reads OnGuard cardholders and visitors and turns them into user records. They come from one of
' three sources: the OpenAccess API, WMI queries paged by ID range for large data sets, or single
' WMI queries. UpdateUsers collects the mapped records and fills in company IDs through
' MapUsersToCompanyAndWatchList. It then links each user to its badges from the supplied badge
' table and, when deletion is enabled and the sync had no failures, works out which users and
' vehicles are gone. Finally it raises the removal events and passes the updated records to the
' message queue.
Imports System.Collections.Generic
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports DataManagerBase
Imports Ralvaria.Utilities.cMemoryUsage
Imports Microsoft.VisualBasic
Imports System.Security
Imports System.Linq
Imports Ralvaria.Models
Imports Ralvaria.Forms.frmSetupbaseV1.cDatabaseField
Imports System.Net.Http
Imports System.Management
Imports Ralvaria.Forms
Imports System.Text.RegularExpressions.Regex
Imports System.Runtime.InteropServices.Marshal
Imports Newtonsoft.Json.Linq
Imports System.Data.Common
Imports Microsoft.AspNet.SignalR.Client
Imports Newtonsoft.Json

Partial Public Class OnGuardDataManager
    Inherits cBaseDataManager


    ''' <summary>
    ''' Returns True only if no step failed. Returns False early when a data source cannot be
    ''' reached or returns nothing, so no deletions are raised from an empty or partial result.
    ''' htEmployeeBadges maps a key to a List(Of BaseData) of badges and may be Nothing, in which
    ''' case badge linking is skipped.
    ''' </summary>
    Private Function UpdateUsers(syncType As SyncTypes, htEmployeeBadges As Hashtable) As Boolean

        ' Cleared by ManagementException handlers and the outer Catch. It decides whether removal
        ' events are raised and is the function's result.
        Dim bOK As Boolean = True

        Dim sQuery = "SELECT * FROM Lnl_Person"

        If m_bCardholdersNoVisitors Then
            sQuery = "SELECT * FROM Lnl_Cardholder"
        End If

        Dim sError = ""

        ' Stay Nothing unless the deletion step runs. The removal events at the end raise only
        ' lists that are not Nothing and have entries.
        Dim lstDeletes As List(Of BaseData) = Nothing
        Dim lstVehicleDeletes As List(Of BaseData) = Nothing
        Dim lstVehicleTypeDeletes As List(Of BaseData) = Nothing

        Dim mosSearcher As System.Management.ManagementObjectSearcher = Nothing

        ' lstSyncUsers holds every record seen and is the reference set for deletion.
        ' lstUpdateUsers holds the full records to publish. They are the same list in the
        ' OpenAccess and plain WMI paths but differ in the large-data path.
        Dim lstSyncUsers As New List(Of BaseData)
        Dim lstUpdateUsers As New List(Of BaseData)

        Try
            If m_bUseOpenAccess Then

                ' The flag is set True before the fetch and read again before deletions, so
                ' deletions run only if it is still True when that check is reached.
                setNoSyncFailures(syncType, True)

                Dim strWhere As String = ""

                ' The segment ID list is wrapped in parentheses so it can be combined with other
                ' conditions as a single clause.
                If m_bCardholderSegment Then
                    Dim strSegmentIDs = BuildSegmentIDList(True, True, False)
                    If Not String.IsNullOrEmpty(strSegmentIDs) Then
                        strWhere &= " (" & strSegmentIDs & ")"
                    End If
                End If

                ' Fetches cardholders page by page starting at page 1. A Nothing result means the
                ' fetch failed, so the method stops before any deletion is worked out.
                lstSyncUsers = GetOpenAccessUserMultiThreaded("lnl_cardholder", True, htEmployeeBadges, 1, m_iPageSize, strWhere, "", -1, "", syncType)

                If lstSyncUsers Is Nothing Then
                    Return False
                End If

                If Not m_bCardholdersNoVisitors Then

                    ' With visitor segments enabled, the cardholder segment filter is reused as
                    ' is. It is empty if the cardholder segment option produced none.
                    If Not m_bVisitorSegment Then
                        strWhere = ""
                    End If

                    ' A Nothing visitor result aborts the whole sync, even though cardholders were
                    ' already read, so a missing visitor list cannot cause visitors to be treated
                    ' as deleted.
                    Dim lstVisitors = GetOpenAccessUserMultiThreaded("lnl_visitor", True, htEmployeeBadges, 1, m_iPageSize, strWhere, "", -1, "", syncType)

                    If lstVisitors IsNot Nothing Then
                        lstSyncUsers.AddRange(lstVisitors)
                    Else
                        RaiseLoggedEvent("No Visitors Found: " & sError, LOG_TYPE.CRITICAL)
                        Return False
                    End If
                End If

                ' Company lookup runs when either setting is set. MapUsersToCompanyAndWatchList
                ' itself checks each setting before using it.
                If Not String.IsNullOrEmpty(m_sCompanyReference) OrElse Not String.IsNullOrEmpty(m_sWatchListField) Then
                    MapUsersToCompanyAndWatchList(lstSyncUsers)
                End If

                ' Here lstUpdateUsers and lstSyncUsers are the same list, so badge links added
                ' later also appear in the delete set.
                lstUpdateUsers = lstSyncUsers
            Else

                Dim moTestCollection As System.Management.ManagementObjectCollection = Nothing
                Dim moTest As System.Management.ManagementObject

                Dim iCount As Integer

                ' Large-data mode reads IDs in fixed-width ranges and publishes each range as soon
                ' as it is read, so the full person set is never held at once.
                If m_bLargeUserData Then

                    Dim mosScope As System.Management.ManagementScope = TestScopeConnect(sError)

                    If mosScope Is Nothing Then
                        RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sError, LOG_TYPE.CRITICAL)
                        Return False
                    End If

                    ' Both start at 0 because Integer locals default to zero. iCurrent is the
                    ' lower ID bound of the current range. iNoDataCount counts consecutive ranges
                    ' that returned nothing.
                    Dim iCurrent As Integer
                    Dim iNoDataCount As Integer

                    iCount = 0

                    Do

                        Dim bData As Boolean = False

                        ' With m_LargeDataStepSize of 1000 and iCurrent of 2000, the query covers
                        ' IDs 2000 to 2999. The range is half open, so no ID is read twice.
                        sQuery = "SELECT * FROM Lnl_Cardholder WHERE ID >= " & iCurrent & " AND ID < " & iCurrent + m_LargeDataStepSize
                        If m_bCardholderSegment Then
                            Dim strSegmentIDs = BuildSegmentIDList(True, True, False)
                            If Not String.IsNullOrEmpty(strSegmentIDs) Then
                                sQuery &= " AND (" & strSegmentIDs & ")"
                            End If
                        End If

                        RaiseLoggedEvent("Management Query:  " & sQuery, LOG_TYPE.VERBOSE)
                        Dim enum_Options As EnumerationOptions = New EnumerationOptions()

                        ' A forward-only enumeration fetched in large blocks, so WMI need not keep
                        ' already-read objects for rewinding.
                        enum_Options.BlockSize = 30000
                        enum_Options.Rewindable = False


                        mosSearcher = New System.Management.ManagementObjectSearcher(mosScope,
                                New System.Management.ObjectQuery(sQuery), enum_Options)

                        moTestCollection = mosSearcher.Get()

                        Try

                            For Each moTest In moTestCollection

                                ' A Nothing result from OnGuardMapUser is skipped. It neither
                                ' counts as data for the empty-range check nor enters either list.
                                Dim objData As BaseData = OnGuardMapUser(moTest, m_sCompanyReference, m_sWatchListField, m_sVisitorIDField, m_sVisitCompanyField, m_bOnguardSyncEmail, m_bOnguardSyncPhoneNo)
                                If objData IsNot Nothing Then
                                    bData = True
                                    lstUpdateUsers.Add(objData)
                                    iCount = iCount + 1
                                    ' Progress is logged at every hundredth mapped record, and the
                                    ' count shown is the size of the current range's batch.
                                    If (iCount Mod 100 = 0) Then
                                        If m_bCardholdersNoVisitors Then
                                            RaiseLoggedEvent("Lnl_Cardholder " & lstUpdateUsers.Count, LOG_TYPE.INFORMATION)
                                        Else
                                            RaiseLoggedEvent("Lnl_Person " & lstUpdateUsers.Count, LOG_TYPE.INFORMATION)
                                        End If
                                    End If
                                    ' Only the external_id is kept for the delete comparison, so
                                    ' memory stays small while full records are published and
                                    ' dropped range by range.
                                    Dim objUserDataSync = New UserData()
                                    objUserDataSync.external_id = objData.external_id
                                    lstSyncUsers.Add(objUserDataSync)
                                End If
                            Next moTest

                        Catch ex As ManagementException
                            RaiseLoggedEvent("Error in UpdateUsers: " & GetExceptionText(ex, 25), LOG_TYPE.CRITICAL)
                            RaiseLoggedEvent("Error in UpdateUsers: Check if Onguard Cardholder Segment option enabled matches XPressEntry Data Manager Visitor Segment enabled", LOG_TYPE.CRITICAL)
                            bOK = False
                            ' Exit Do leaves the loop before the disposals below. The checks after
                            ' the loop release the searcher and collection in that case.
                            Exit Do
                        End Try

                        ' Released before the visitor query reuses both variables for the same ID
                        ' range.
                        moTestCollection.Dispose()
                        moTestCollection = Nothing
                        mosSearcher.Dispose()
                        mosSearcher = Nothing

                        If Not m_bCardholdersNoVisitors Then

                            ' Visitors are read over the same ID range as cardholders, so one
                            ' iteration covers both tables for that range.
                            sQuery = "SELECT * FROM Lnl_Visitor WHERE ID >= " & iCurrent & " AND ID < " & iCurrent + m_LargeDataStepSize
                            If m_bVisitorSegment Then
                                Dim strSegmentIDs = BuildSegmentIDList(True, True, False)
                                If Not String.IsNullOrEmpty(strSegmentIDs) Then
                                    sQuery &= " AND (" & strSegmentIDs & ")"
                                End If
                            End If

                            RaiseLoggedEvent("Management Query:  " & sQuery, LOG_TYPE.VERBOSE)

                            enum_Options.BlockSize = 30000
                            enum_Options.Rewindable = False

                            mosSearcher = New System.Management.ManagementObjectSearcher(mosScope,
                                New System.Management.ObjectQuery(sQuery), enum_Options)

                            moTestCollection = mosSearcher.Get()

                            Try

                                For Each moTest In moTestCollection
                                    Dim objData As BaseData = OnGuardMapUser(moTest, m_sCompanyReference, m_sWatchListField, m_sVisitorIDField, m_sVisitCompanyField, m_bOnguardSyncEmail, m_bOnguardSyncPhoneNo)
                                    If objData IsNot Nothing Then
                                        bData = True
                                        lstUpdateUsers.Add(objData)
                                        iCount = iCount + 1
                                        If (iCount Mod 100 = 0) Then
                                            If m_bCardholdersNoVisitors Then
                                                RaiseLoggedEvent("Lnl_Cardholder " & lstUpdateUsers.Count, LOG_TYPE.INFORMATION)
                                            Else
                                                RaiseLoggedEvent("Lnl_Person " & lstUpdateUsers.Count, LOG_TYPE.INFORMATION)
                                            End If
                                        End If
                                        Dim objUserDataSync = New UserData()
                                        objUserDataSync.external_id = objData.external_id
                                        lstSyncUsers.Add(objUserDataSync)
                                    End If
                                Next moTest


                            Catch ex As ManagementException
                                RaiseLoggedEvent("Error in UpdateUsers: " & GetExceptionText(ex, 25), LOG_TYPE.CRITICAL)
                                RaiseLoggedEvent("Error in UpdateUsers: Check if Onguard Visitor Segment option enabled matches XPressEntry Data Manager Visitor Segment enabled", LOG_TYPE.CRITICAL)
                                bOK = False
                                Exit Do
                            End Try
                        End If

                        If m_bCardholdersNoVisitors Then
                            RaiseLoggedEvent("Lnl_Cardholder : " & lstUpdateUsers.Count, LOG_TYPE.INFORMATION)
                        Else
                            RaiseLoggedEvent("Lnl_Cardholder/Lnl_Visitor : " & lstUpdateUsers.Count, LOG_TYPE.INFORMATION)
                        End If

                        ' Guards the cardholder-only case, where the two objects were already
                        ' released and set to Nothing above.
                        If moTestCollection IsNot Nothing Then
                            moTestCollection.Dispose()
                            moTestCollection = Nothing
                        End If

                        If mosSearcher IsNot Nothing Then
                            mosSearcher.Dispose()
                            mosSearcher = Nothing
                        End If

                        ' Any mapped record resets the counter, so only consecutive empty ranges
                        ' count toward ending the loop.
                        If bData Then
                            iNoDataCount = 0
                        Else
                            iNoDataCount = iNoDataCount + 1
                            RaiseLoggedEvent("Large User Data Set.  No Data Returned: " & iNoDataCount, LOG_TYPE.INFORMATION)
                        End If

                        'step to next block of data to get
                        iCurrent = iCurrent + m_LargeDataStepSize

                        RaiseLoggedEvent("Large User Data Set.  There are " & lstUpdateUsers.Count & " Person Records.", LOG_TYPE.INFORMATION)

                        ' Each non-empty range is company-mapped and published through
                        ' RaiseUsersUpdated, then cleared. This is why lstUpdateUsers no longer
                        ' holds those records after the loop.
                        If lstUpdateUsers.Count > 0 Then

                            If Not String.IsNullOrEmpty(m_sCompanyReference) OrElse Not String.IsNullOrEmpty(m_sWatchListField) Then
                                MapUsersToCompanyAndWatchList(lstUpdateUsers)
                            End If

                            RaiseUsersUpdated(lstUpdateUsers, Nothing)
                            lstUpdateUsers.Clear()

                        End If

                    Loop While (iNoDataCount <= m_LargeDataFailureCount)

                    ' Reached with live objects only when a ManagementException left the loop
                    ' through Exit Do.
                    If moTestCollection IsNot Nothing Then
                        moTestCollection.Dispose()
                        moTestCollection = Nothing
                    End If

                    If mosSearcher IsNot Nothing Then
                        mosSearcher.Dispose()
                        mosSearcher = Nothing
                    End If

                Else
                    ' Plain WMI mode reads all cardholders and then all visitors in one query
                    ' each, keeping everything in lstUpdateUsers.
                    Dim mosScope As System.Management.ManagementScope = TestScopeConnect(sError)

                    If mosScope Is Nothing Then
                        RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sError, LOG_TYPE.CRITICAL)
                        Return False
                    End If


                    sQuery = "SELECT * FROM Lnl_Cardholder"
                    If m_bCardholderSegment Then
                        Dim strSegmentIDs = BuildSegmentIDList(True, True, False)
                        If Not String.IsNullOrEmpty(strSegmentIDs) Then
                            ' Without an ID range, the segment list becomes the whole WHERE clause
                            ' instead of an extra AND condition.
                            sQuery &= " WHERE " & strSegmentIDs
                        End If
                    End If

                    RaiseLoggedEvent("Management Query:  " & sQuery, LOG_TYPE.VERBOSE)

                    Dim enum_Options As EnumerationOptions = New EnumerationOptions()

                    enum_Options.BlockSize = 30000

                    mosSearcher = New System.Management.ManagementObjectSearcher(mosScope,
                        New System.Management.ObjectQuery(sQuery))

                    moTestCollection = mosSearcher.Get()
                    iCount = 0

                    Try

                        For Each moTest In moTestCollection

                            ' Every mapped result is added, including Nothing. Later steps test
                            ' each entry's type, so Nothing entries are passed over there.
                            lstUpdateUsers.Add(OnGuardMapUser(moTest, m_sCompanyReference, m_sWatchListField, m_sVisitorIDField, m_sVisitCompanyField, m_bOnguardSyncEmail, m_bOnguardSyncPhoneNo))
                            iCount = iCount + 1
                            ' Logs the first record and then every hundredth one after it: counts
                            ' 1, 101, 201 and so on.
                            If (iCount Mod 100 = 1) Then
                                RaiseLoggedEvent("Lnl_Person " & iCount, LOG_TYPE.INFORMATION)
                            End If
                        Next moTest
                        RaiseLoggedEvent("Lnl_Person " & iCount, LOG_TYPE.INFORMATION)
                    Catch ex As ManagementException
                        RaiseLoggedEvent("Error in UpdateUsers: " & GetExceptionText(ex, 25), LOG_TYPE.CRITICAL)
                        RaiseLoggedEvent("Error in UpdateUsers: Check if Onguard Cardholder Segment option enabled matches XPressEntry Data Manager Visitor Segment enabled", LOG_TYPE.CRITICAL)
                        ' A cardholder failure clears bOK but still lets the visitor query run.
                        ' The removal steps are skipped because bOK is False.
                        bOK = False
                    End Try

                    moTestCollection.Dispose()
                    moTestCollection = Nothing
                    mosSearcher.Dispose()
                    mosSearcher = Nothing

                    sQuery = "SELECT * FROM Lnl_Visitor"
                    If m_bVisitorSegment Then
                        Dim strSegmentIDs = BuildSegmentIDList(True, True, False)
                        If Not String.IsNullOrEmpty(strSegmentIDs) Then
                            sQuery &= " WHERE " & strSegmentIDs
                        End If
                    End If
                    RaiseLoggedEvent("Management Query:  " & sQuery, LOG_TYPE.VERBOSE)
                    enum_Options.BlockSize = 30000


                    mosSearcher = New System.Management.ManagementObjectSearcher(mosScope,
                        New System.Management.ObjectQuery(sQuery))


                    moTestCollection = mosSearcher.Get()

                    Try

                        For Each moTest In moTestCollection
                            lstUpdateUsers.Add(OnGuardMapUser(moTest, m_sCompanyReference, m_sWatchListField, m_sVisitorIDField, m_sVisitCompanyField, m_bOnguardSyncEmail, m_bOnguardSyncPhoneNo))
                            ' iCount keeps counting from the cardholder total, so the value logged
                            ' afterwards is cardholders plus visitors.
                            iCount = iCount + 1
                            If (iCount Mod 100 = 1) Then
                                RaiseLoggedEvent("Lnl_Person " & iCount, LOG_TYPE.INFORMATION)
                            End If
                        Next moTest
                    Catch ex As ManagementException
                        RaiseLoggedEvent("Error in UpdateUsers: " & GetExceptionText(ex, 25), LOG_TYPE.CRITICAL)
                        RaiseLoggedEvent("Error in UpdateUsers: Check if Onguard Visitor Segment option enabled matches XPressEntry Data Manager Visitor Segment enabled", LOG_TYPE.CRITICAL)
                        bOK = False
                    End Try

                    moTestCollection.Dispose()
                    moTestCollection = Nothing

                    RaiseLoggedEvent("Lnl_Person " & iCount, LOG_TYPE.INFORMATION)

                    ' Zero rows from both tables is treated as a failed read rather than an empty
                    ' system, so nothing is deleted.
                    If iCount = 0 Then
                        RaiseLoggedEvent("No Results Found in Lenel. Doing Nothing. ", LOG_TYPE.CRITICAL)
                        mosSearcher.Dispose()
                        Return False
                    End If

                    mosSearcher.Dispose()

                    If lstUpdateUsers.Count = 0 Then
                        RaiseLoggedEvent("No Results Found in Lenel. Doing Nothing. ", LOG_TYPE.CRITICAL)
                        Return False
                    End If

                    If Not String.IsNullOrEmpty(m_sCompanyReference) OrElse Not String.IsNullOrEmpty(m_sWatchListField) Then
                        MapUsersToCompanyAndWatchList(lstUpdateUsers)
                    End If
                    ' From here on, the full record list also serves as the delete reference set.
                    lstSyncUsers = lstUpdateUsers

                End If
            End If

            ' Badges are linked to users by matching each badge's external_data_2 to a user's
            ' external_id. Only users still in lstUpdateUsers at this point can receive links.
            If bOK AndAlso htEmployeeBadges IsNot Nothing Then

                Dim htUserBadges As Hashtable = New Hashtable

                If lstUpdateUsers IsNot Nothing Then
                    For Each objUser As BaseData In lstUpdateUsers
                        If TypeOf (objUser) Is UserData Then
                            ' Hashtable.Add throws on a repeated key, so two users with the same
                            ' external_id end in the outer Catch and a False result.
                            htUserBadges.Add(objUser.external_id, objUser)
                        End If
                    Next
                End If

                For Each sKey As String In htEmployeeBadges.Keys
                    Dim BadgeList As List(Of BaseData) = CType(htEmployeeBadges(sKey), List(Of BaseData))
                    If BadgeList IsNot Nothing Then
                        For Each objData As BaseData In BadgeList
                            If TypeOf (objData) Is BadgeData Then
                                Dim objBadge As BadgeData = TryCast(objData, BadgeData)
                                ' Badges whose external_data_2 matches no collected user are left
                                ' without a user_id dependency.
                                If htUserBadges.ContainsKey(objBadge.external_data_2) Then
                                    CType(htUserBadges(objBadge.external_data_2), BaseData).lstDependencies.Add(New BaseDataDependency("user_id", objBadge, ""))
                                End If
                            End If
                        Next
                    End If
                Next

            End If

            ' Deletion is worked out only when the read succeeded, the no-failure flag for this
            ' sync type is still True, and deletion is enabled.
            If bOK AndAlso GetNoSyncFailures(syncType) = True AndAlso m_bEnableDeleteRecords Then
                Try
                    Dim lstVehicleTypes As New List(Of BaseData)
                    Dim lstVehicles As New List(Of BaseData)
                    Dim lstPersons As New List(Of BaseData)

                    ' Records are split by type so each table is compared only against its own
                    ' kind. In the large-data path only UserData stubs exist, so the vehicle lists
                    ' stay empty.
                    For Each objUpdateData As BaseData In lstSyncUsers
                        If TypeOf (objUpdateData) Is UserData Then
                            lstPersons.Add(objUpdateData)
                        ElseIf TypeOf (objUpdateData) Is VehicleData Then
                            lstVehicles.Add(objUpdateData)
                        ElseIf TypeOf (objUpdateData) Is UserVehicleTypeData Then
                            lstVehicleTypes.Add(objUpdateData)
                        End If
                    Next

                    lstDeletes = GetDeletedRecords("users", lstPersons, True, Nothing)
                    lstVehicleDeletes = GetDeletedRecords("vehicles", lstVehicles, True, Nothing)
                    lstVehicleTypeDeletes = GetDeletedRecords("users_vehicle_types", lstVehicleTypes, True, Nothing)
                Catch ex As Exception
                    RaiseLoggedEvent("Error Getting Users for Deletion in OnGuard: " & GetExceptionText(ex, 25), LOG_TYPE.CRITICAL)
                    ' A failure here drops the user deletions but leaves bOK unchanged, so any
                    ' updates still go out.
                    lstDeletes = Nothing
                End Try
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Error in UpdateUsers: " & GetExceptionText(ex, 25), LOG_TYPE.CRITICAL)
            bOK = False
        End Try

        ' Removal events are raised only after a fully successful read, so a partial read never
        ' reports missing users as removed.
        If bOK Then

            If lstDeletes IsNot Nothing AndAlso lstDeletes.Count > 0 Then
                RaiseUsersRemoved(lstDeletes)
            End If

            If lstVehicleDeletes IsNot Nothing AndAlso lstVehicleDeletes.Count > 0 Then
                RaiseVehiclesRemoved(lstVehicleDeletes)
            End If

            If lstVehicleTypeDeletes IsNot Nothing AndAlso lstVehicleTypeDeletes.Count > 0 Then
                RaiseUserVehicleTypesRemoved(lstVehicleTypeDeletes)
            End If
        End If

        ' Records left in lstUpdateUsers are sent to the message queue whether or not bOK is True.
        If (lstUpdateUsers.Count > 0) Then
            RaiseMessageQueueDataChanged(lstUpdateUsers)
        End If

        Return bOK

    End Function

    ''' <summary>
    ''' Sets company_id on each UserData in the list. Visitors are matched by company name and other
    ''' users by company external_id, both against the local companies table. The list itself is
    ''' changed in place and not replaced.
    ''' </summary>
    Private Sub MapUsersToCompanyAndWatchList(ByRef lstLnl_Person As List(Of BaseData))

        Dim htWatchLists As Hashtable = Nothing
        Dim htCompanies As Hashtable = Nothing
        ' Always created, so the visitor lookup below works even when it stays empty because no
        ' company reference is set.
        Dim htVisitCompanies As Hashtable = New Hashtable
        Dim lstCompanies As DataRowCollection

        If Not String.IsNullOrEmpty(m_sCompanyReference) Then
            htCompanies = New Hashtable

            ' Only live companies with a non-empty external_id are loaded. Keys have the DM prefix
            ' removed so they can match the raw values held on users.
            lstCompanies = g_dbConn.GetDataRowsBySQL("SELECT id, external_id, name from companies where deleted_at IS NULL and external_id IS NOT NULL AND external_id <> ''", Nothing, Nothing, "")

            For Each objRow As DataRow In lstCompanies
                htCompanies(RemoveDMPrefix(modGeneral.NullToString(objRow("external_id"), ""))) = modGeneral.NullToString(objRow("id"), "")
                ' The name-to-ID table is filled only inside the company-reference branch, so
                ' visitor company lookup finds entries only when m_sCompanyReference is set.
                If m_sVisitCompanyField IsNot Nothing Then
                    htVisitCompanies(modGeneral.NullToString(objRow("name"), "")) = modGeneral.NullToString(objRow("id"), "")
                End If
            Next
        End If

        If Not String.IsNullOrEmpty(m_sWatchListField) Then
            htWatchLists = New Hashtable

            ' Watch lists are keyed in the same way as companies: external_id with the prefix
            ' removed, mapped to the local id.
            Dim lstWatchLists = g_dbConn.GetDataRowsBySQL("SELECT id, external_id from watch_lists where deleted_at IS NULL and external_id IS NOT NULL AND external_id <> ''", Nothing, Nothing, "")

            For Each objRow As DataRow In lstWatchLists
                htWatchLists(RemoveDMPrefix(modGeneral.NullToString(objRow("external_id"), ""))) = modGeneral.NullToString(objRow("id"), "")
            Next
        End If

        For Each objData As BaseData In lstLnl_Person

            If TypeOf (objData) Is UserData Then
                Dim objUser = CType(objData, UserData)

                ' For visitors, external_data_2 holds a value looked up by company name. For other
                ' users, it is looked up by company external_id.
                If objUser.is_visitor Then

                    If Not String.IsNullOrEmpty(m_sVisitCompanyField) AndAlso objUser.external_data_2 IsNot Nothing Then
                        ' A name with no entry gives Nothing, and CInt(Nothing) is 0, so unmatched
                        ' visitors get company_id 0.
                        objUser.company_id = CInt(htVisitCompanies.Item(objUser.external_data_2))
                    End If

                Else

                    ' Guarded by the same setting that creates htCompanies, so the Nothing table
                    ' is never indexed. Unmatched references also give company_id 0.
                    If Not String.IsNullOrEmpty(m_sCompanyReference) AndAlso objUser.external_data_2 IsNot Nothing Then
                        objUser.company_id = CInt(htCompanies.Item(objUser.external_data_2))
                    End If
                End If

            End If
        Next

    End Sub
End Class
