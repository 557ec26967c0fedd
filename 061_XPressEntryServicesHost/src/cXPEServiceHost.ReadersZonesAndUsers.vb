' Serves the service API calls for readers, doors, badges, zone occupants and users by building
' SQL text, running it through the shared database helpers and wrapping each returned row in a
' data object. Most queries branch on g_iConnType, writing TOP n in front of the columns for SQL
' Server and LIMIT n at the end for other engines, so both branches must be edited together.
' GetZoneOccupants and GetUsers open their own connection from g_sConn, run several statements on
' it and close and dispose it in a Finally block. The other methods let the helpers use their
' default connection. Errors reach the caller through the ByRef sErr string: the helpers receive
' it, and the two Try blocks write caught exception messages into it.
Imports System.ServiceModel
Imports System.Data.Common
Imports XPressEntry
Imports Ralvaria.DatabaseSync.modDatabase
Imports System.Security.Cryptography
Imports Ralvaria.Utilities
Imports System.Diagnostics
Imports Ralvaria.RFID.XpressEntryRFIDReader
Imports Ralvaria.Models
Imports XPressEntryServicesHost.cXPEServiceHost

Partial Public Class cXPEServiceHost
    Implements IXPressEntryAPI, IXPressEntryAPICallbacks, IXPressEntryCommonAPI


    ''' <summary>
    ''' gets the count of the number of IDScan licence that are attached to extension readers
    ''' </summary>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    Public Function GetIDScanLicenseCount(ByRef sErr As String) As Integer Implements IXPressEntryCommonAPI.GetIDScanLicenseCount
        WriteLog($"GetIDScanLicenseCount Called")
        ' The count comes entirely from GetIDScanLicenseCountData. This method only logs the call
        ' and passes sErr through, so the caller sees that function's error text.
        Return GetIDScanLicenseCountData(sErr)
    End Function

    ''' <summary>
    ''' Gets all registered handheld readers
    ''' </summary>
    ''' <returns> List of Readers </returns>
    Public Function GetAllHandhelds(ByRef sErr As String) As List(Of ReaderData) Implements IXPressEntryCommonAPI.GetAllHandhelds
        WriteLog($"GetAllHandhelds Called")
        Return GetAllReaderData(True, True, sErr)
    End Function


    ''' <summary>
    ''' Returns non-deleted readers joined to their profile and sorted by name. Each row gets three
    ''' correlated subqueries over reader_activities rows with no logged_out_at: current_user_id,
    ''' that activity's updated_at as last_checked_in_at, and logged_in_user_name. Readers whose
    ''' profile_id has no reader_profiles row are dropped by the INNER JOIN.
    ''' </summary>
    Public Function GetReadersForTreeview(ByRef sErr As String) As List(Of ReaderData) Implements IXPressEntryCommonAPI.GetReadersForTreeview

        Dim sSelect As String = ""
        ' The same subquery is written twice because SQL Server wants TOP 1 before the column and
        ' other engines want LIMIT 1 after ORDER BY. Only the name subquery joins users and skips
        ' deleted users; current_user_id does not.
        If g_iConnType = DB_TYPES.SQLSERVER Then
            sSelect = $"(SELECT TOP 1 {GetSQLForFullName()} as full_name FROM reader_activities
            INNER JOIN users on users.id=reader_activities.user_id 
        WHERE users.deleted_at IS NULL AND reader_activities.reader_id=readers.id AND logged_out_at IS NULL 
  ORDER BY logged_out_at Desc) as logged_in_user_name"

        Else
            sSelect = $"(SELECT {GetSQLForFullName()} as full_name FROM reader_activities
            INNER JOIN users on users.id=reader_activities.user_id 
        WHERE users.deleted_at IS NULL AND reader_activities.reader_id=readers.id AND logged_out_at IS NULL 
  ORDER BY logged_out_at Desc LIMIT 1) as logged_in_user_name"

        End If

        Dim sFields As String = ""
        If g_iConnType = DB_TYPES.SQLSERVER Then
            ' readers.* and reader_profiles.* both go into the same row, followed by the computed
            ' columns. The whole list is passed to ReaderData.
            sFields = $"readers.*, (SELECT TOP 1 user_id FROM reader_activities WHERE reader_id=readers.id AND logged_out_at IS NULL) as current_user_id, (SELECT TOP 1 ra.updated_at FROM reader_activities ra WHERE ra.reader_id=readers.id AND logged_out_at IS NULL ORDER BY logged_out_at Desc) AS last_checked_in_at, reader_profiles.*, {sSelect}"
        Else
            sFields = $"readers.*, (SELECT user_id FROM reader_activities WHERE reader_id=readers.id AND logged_out_at IS NULL LIMIT 1) as current_user_id, (SELECT ra.updated_at FROM reader_activities ra WHERE ra.reader_id=readers.id AND logged_out_at IS NULL ORDER BY logged_out_at Desc LIMIT 1) AS last_checked_in_at, reader_profiles.*, {sSelect}"
        End If

        Dim dt As DataTable = GetDataTableBySQL($"SELECT {sFields} 
 FROM readers 
 INNER JOIN reader_profiles on reader_profiles.id = readers.profile_id 
 WHERE readers.deleted_at IS NULL ORDER BY readers.NAME ASC",, Nothing, sErr)
        ' A Nothing table makes the method return Nothing, while a table with no rows gives an
        ' empty list. Callers must handle both.
        If dt IsNot Nothing Then
            dt.TableName = "readers"
        End If

        If dt Is Nothing Then
            Return Nothing
        End If
        Dim lReaders As New List(Of ReaderData)
        For Each r As DataRow In dt.Rows
            ' Rows are built with the second ReaderData argument set to True, unlike
            ' GetExternalReadersForPanel, which uses the one-argument constructor.
            lReaders.Add(New ReaderData(r, True))
        Next

        Return lReaders

    End Function


    ''' <summary>
    ''' Gets external readers (extenders) for given panel using external_id in readers table
    ''' </summary>
    ''' <param name="iPanelID"></param>
    ''' <returns> List of Readers </returns>
    Public Function GetExternalReadersForPanel(iPanelID As Integer, ByRef sErr As String) As List(Of ReaderData) Implements IXPressEntryCommonAPI.GetExternalReadersForPanel
        WriteLog($"GetExternalReadersForPanel({iPanelID}) Called")
        ' Extender readers are recognised by an external_id of the form panel id, colon, number.
        ' LIKE '7:%' is anchored at the start, so panel 7 does not pick up ids beginning 17:. The
        ' ORDER BY strips the prefix and sorts the rest as an integer: 7:2, 7:10 and 7:1 come back
        ' in the order 1, 2, 10 rather than the text order 1, 10, 2.
        Dim dt As DataTable = GetDataTableBySQL($"SELECT r.id AS reader_id, r.* FROM readers r 
 WHERE r.deleted_at IS NULL and r.external_id IS NOT NULL and r.external_id <> '' 
 AND r.external_id LIKE '{iPanelID}:%' ORDER BY CAST(replace(r.external_id,'{iPanelID}:', '') AS INTEGER) ",, Nothing, sErr)
        If dt IsNot Nothing Then
            dt.TableName = "readers"
        End If

        If dt Is Nothing Then
            Return Nothing
        End If
        Dim lReaders As New List(Of ReaderData)
        For Each r As DataRow In dt.Rows
            Dim reader As New ReaderData(r)
            lReaders.Add(reader)
        Next

        Return lReaders

    End Function

    ''' <summary>
    ''' Gets all registered doors in XPress by Calling Fn in XPressEntryServiceModule
    ''' </summary>
    ''' <returns> List of doors</returns>
    Public Function GetAllDoors(ByRef sErr As String) As List(Of DoorData) Implements IXPressEntryCommonAPI.GetAllDoors
        Return modXpressEntry.GetAllDoors(sErr)

    End Function


    ''' <summary>
    ''' for xpress admin - get list of readers
    ''' </summary>
    ''' <param name="bRFIDOnly">special param, that indicate if we need to only co-join rfid readers</param>
    ''' <param name="bEnabledOnly">special param, that indicate if we need to include only enabled rfid reader</param>
    ''' <returns></returns>
    Public Function GetFilteredReaders(bRFIDOnly As Boolean, bEnabledOnly As Boolean, Optional ByRef sErr As String = "") As List(Of ReaderData) Implements IXPressEntryAPI.GetFilteredReaders
        WriteLog($"GetFilteredReaders Called")
        Dim sSQL As String = ""
        ' With bRFIDOnly the INNER JOIN keeps only readers linked to an RFID reader. Under the
        ' LEFT JOIN, an unlinked reader has NULL rf columns, and rf.deleted_at Is NULL still
        ' holds, so it is kept.
        Dim sJoinType As String = "LEFT"
        If bRFIDOnly Then
            sJoinType = "INNER"
        End If
        sSQL = $"SELECT r.name, r.id AS reader_id, rf.id AS rfid_id, rf.name AS rfid_name, r.* FROM readers r {sJoinType} JOIN rfid_readers rf ON r.rfid_reader_id = rf.id WHERE r.deleted_at Is NULL And rf.deleted_at Is NULL"
        If bEnabledOnly Then
            ' rf.enabled <> 0 is not true for NULL, so bEnabledOnly also removes readers with no
            ' RFID link, even when the join is LEFT.
            sSQL &= " And (rf.enabled <> 0)"
        End If
        sSQL &= " ORDER BY r.name ASC "
        Dim dt As DataTable = GetDataTableBySQL(sSQL,, Nothing, sErr)
        If dt IsNot Nothing Then
            dt.TableName = "readers"
        End If
        Dim lRet As New List(Of ReaderData)
        ' An empty list, never Nothing, is returned when no table comes back.
        If dt Is Nothing Then Return lRet
        For Each row As DataRow In dt.Rows
            lRet.Add(New ReaderData(row))
        Next row
        Return lRet

    End Function

    ''' <summary>
    ''' Gets all registered badges from the badges DB
    ''' </summary>
    ''' <returns> List of Badges </returns>
    Public Function GetBadges(iLimit As Integer, iOffset As Integer, iID As Integer, Optional ByRef sErr As String = "") As List(Of BadgeData) Implements IXPressEntryAPI.GetBadges
        WriteLog($"GetBadges Called")

        Dim sLimit As String = ""
        Dim sOffset As String = ""
        Dim sUserFilter As String = ""
        ' Only -1 means every user. Any other iID, including other negatives, adds a user_id
        ' condition.
        If iID <> -1 Then
            sUserFilter = $" And user_id = {iID.ToString}"
        End If

        ' A negative limit or offset leaves its clause out. For example, iLimit 50 and iOffset 100
        ' give " LIMIT 50 OFFSET 100", and iLimit -1 with iOffset 100 gives " OFFSET 100" alone.
        If iLimit >= 0 Then
            sLimit = $" LIMIT {iLimit}"
        End If
        If iOffset >= 0 Then
            sOffset = $" OFFSET {iOffset}"
        End If

        ' Activation and expiration dates are selected through RTRIM, which returns them with
        ' trailing spaces removed. The LEFT JOIN keeps badges whose type row is missing, with
        ' badge_type_name NULL.
        Dim dt As DataTable = GetDataTableBySQL($"SELECT RTRIM(activation_date) AS activation_date, RTRIM(expiration_date) AS expiration_date, badge_types.name as badge_type_name, badges.* FROM badges 
 LEFT JOIN badge_types on badge_types.id = badges.badge_type_id
WHERE badges.deleted_at Is NULL {sUserFilter} {sLimit}{sOffset}",, Nothing, sErr)
        If dt IsNot Nothing Then
            dt.TableName = "badges"
        End If
        Dim lRet As New List(Of BadgeData)
        If dt IsNot Nothing Then
            For Each row As DataRow In dt.Rows
                lRet.Add(New BadgeData(row))
            Next
        End If
        Return lRet
    End Function

    Public Function GetZoneOccupantCount(iZoneID As Integer) As Integer Implements IXPressEntryAPI.GetZoneOccupantCount
        WriteLog($"GetZoneOccupantCount Called for {iZoneID}")
        ' user_occupancy rows are matched on users.id itself. The count covers only non-deleted
        ' users whose non-deleted occupancy row has current_zone_id equal to iZoneID.
        Return ExecuteScalarQuery($"SELECT COUNT(*) from users 
 INNER JOIN user_occupancy on user_occupancy.id=users.id 
 WHERE user_occupancy.deleted_at IS NULL and users.deleted_at IS NULL AND user_occupancy.current_zone_id = {iZoneID}")

    End Function

    ''' <summary>
    ''' Gets all Users currently in the given zones
    ''' </summary>
    ''' <returns>List<UserData></returns>
    Public Function GetZoneOccupants(lstZoneIDs As List(Of Integer), sFilter As String, iLimit As Integer, ByRef sErr As String) As List(Of UserData) Implements IXPressEntryAPI.GetZoneOccupants
        WriteLog($"GetZoneOccupants Called")

        ' When GetFilteredActWhereStatement returns an empty string, no WHERE clause is added and
        ' every user with an occupancy row is eligible, up to the row cap.
        Dim sZoneWhereStatement As String = GetFilteredActWhereStatement(lstZoneIDs, sFilter)
        Dim sSQL As String = ""
        Dim sWhereStatement As String = ""
        If Not String.IsNullOrEmpty(sZoneWhereStatement) Then
            sWhereStatement = $" WHERE {sZoneWhereStatement} "
        End If
        Dim sUDFsSQLSTring As String = ""
        ' g_UDF is shared state, so the UDF column list is built while holding g_UDFLockObject.
        ' The returned text is spliced into the select list just before badge_no.
        SyncLock g_UDFLockObject
            sUDFsSQLSTring = BuildUserUDFQueries(g_UDF)
        End SyncLock
        ' A limit below 1, such as 0 or -1, becomes 200. This query therefore always carries a row
        ' cap.
        If iLimit < 1 Then
            iLimit = 200 'default limit
        End If
        Dim sBadgeNo As String = ""
        ' badge_no is the badge number from the user's newest non-deleted badge_activities row by
        ' timestamp. It is NULL when the user has none.
        If g_iConnType = DB_TYPES.SQLSERVER Then
            sBadgeNo = " (select TOP 1 badge_no from badge_activities where user_id=users.id and deleted_at IS NULL order by timestamp DESC) as badge_no,"
        Else
            sBadgeNo = " (Select badge_no from badge_activities where user_id=users.id And deleted_at IS NULL order by timestamp DESC LIMIT 1) As badge_no,"
        End If

        ' The zone name alias differs between branches: current_zone here and current_zone_name in
        ' the other branch. UserData receives whichever one the engine produced.
        If g_iConnType = DB_TYPES.SQLSERVER Then
            sSQL =
  $"SELECT TOP {iLimit} users.id, users.id As user_id,{sUDFsSQLSTring}{sBadgeNo}{GetSQLForFullName()} As name, current_zone_timestamp As current_zone_timestamp, last_seen_timestamp,last_seen_reader_id, readers.name As last_seen_reader_name, zones.name As current_zone, 
 companies.name As company_name, users.* 
 from users 
 INNER JOIN user_occupancy on user_occupancy.id=users.id 
 LEFT JOIN readers On readers.id = user_occupancy.last_seen_reader_id 
 LEFT JOIN zones On user_occupancy.current_zone_id= zones.id 
 LEFT JOIN companies On companies.id = users.company_id 
 {sWhereStatement}
 ORDER BY user_occupancy.current_zone_timestamp DESC 
"

        Else
            sSQL =
      $"Select users.id, users.id As user_id,{sUDFsSQLSTring}{sBadgeNo}{GetSQLForFullName()} As name, current_zone_timestamp As current_zone_timestamp, last_seen_timestamp,last_seen_reader_id, readers.name As last_seen_reader_name, zones.name As current_zone_name, 
 companies.name As company_name, users.* 
 from users 
 INNER JOIN user_occupancy on user_occupancy.id=users.id 
 LEFT JOIN readers On readers.id = user_occupancy.last_seen_reader_id 
 LEFT JOIN zones on user_occupancy.current_zone_id= zones.id 
 LEFT JOIN companies On companies.id = users.company_id 
 {sWhereStatement}
 ORDER BY user_occupancy.current_zone_timestamp DESC 
 LIMIT {iLimit}"

        End If

        Dim dt As DataTable

        Dim lReturnList As List(Of UserData) = Nothing
        Dim oConn As DbConnection = Nothing
        Try
            ' The connection is opened here so the query runs on it. The Finally block closes it
            ' if it is not already closed and disposes it on every path.
            oConn = NewDBConnection(g_sConn,
                          g_iConnType)
            oConn.Open()

            dt = GetDataTableBySQL(sSQL, oConn, Nothing, sErr)


            ' lReturnList stays Nothing both when no table comes back and when an exception is
            ' thrown before it is created. Only the exception case writes the message into sErr.
            If dt IsNot Nothing Then
                dt.TableName = "users"
                lReturnList = New List(Of UserData)
                For Each r As DataRow In dt.Rows
                    Dim nZo As New UserData(r, True)
                    lReturnList.Add(nZo)
                Next
            End If
        Catch ex As Exception
            sErr = "Failed To Get Zone Occupants: " & ex.Message
        Finally
            If oConn IsNot Nothing Then
                If Not oConn.State = ConnectionState.Closed Then
                    oConn.Close()
                End If
                oConn.Dispose()
                oConn = Nothing
            End If
        End Try
        Return lReturnList
    End Function

    ''' <summary>
    ''' Gets all Users currently in the given zones as last zone data
    ''' </summary>
    ''' <returns>List<UserLastZoneData></returns>
    Public Function GetZoneOccupantsAsUserLastZoneData(lstZoneIDs As List(Of Integer), sFilter As String, iLimit As Integer, ByRef sErr As String) As List(Of UserLastZoneData) Implements IXPressEntryAPI.GetZoneOccupantsAsUserLastZoneData
        WriteLog($"GetZoneOccupantsAsUserLastZoneData Called")

        Dim sLimit As String = ""
        Dim sTopRows As String = ""
        ' A limit of 0 or below means no cap here, unlike GetZoneOccupants. A positive limit fills
        ' exactly one of sTopRows or sLimit, depending on the engine.
        If iLimit > 0 Then
            If g_iConnType = DB_TYPES.SQLSERVER Then
                sTopRows = $"TOP {iLimit} "
            Else
                sLimit = $" LIMIT {iLimit} "
            End If
        End If
        Dim sZoneWhereStatement As String = GetFilteredActWhereStatement(lstZoneIDs, sFilter)
        Dim sSQL As String = ""
        Dim sWhereStatement As String = ""
        If Not String.IsNullOrEmpty(sZoneWhereStatement) Then
            sWhereStatement = $" WHERE {sZoneWhereStatement} "
        End If
        ' The LEFT JOIN to user_occupancy keeps users without an occupancy row, with NULL zone
        ' fields. Zones and companies add no selected columns; they are joined so the filtered
        ' WHERE text can refer to them. No deleted_at test appears in this query text itself.
        Dim dt = GetDataTableBySQL($"select {sTopRows}users.id,users.id as user_id,users.external_id,users.external_data,user_occupancy.current_zone_id,
        user_occupancy.updated_at,user_occupancy.current_zone_timestamp,user_occupancy.last_seen_timestamp 
 FROM users left join user_occupancy on users.id=user_occupancy.id 
 LEFT JOIN zones on user_occupancy.current_zone_id= zones.id 
 LEFT JOIN companies on companies.id = users.company_id 
 {sWhereStatement}
 ORDER BY user_occupancy.current_zone_timestamp DESC 
{sLimit}",, Nothing, sErr)

        Dim lReturnList As List(Of UserLastZoneData) = Nothing
        If dt IsNot Nothing Then
            dt.TableName = "users_last_zone"
            lReturnList = New List(Of UserLastZoneData)
            For Each r As DataRow In dt.Rows
                lReturnList.Add(New UserLastZoneData(r))
            Next
        End If
        Return lReturnList
    End Function


    Public Function GetZoneLastChanged() As String Implements IXPressEntryAPI.GetZoneLastChanged
        Dim sUpdatedAt As String = ""
        If g_iConnType = DB_TYPES.SQLSERVER Then
            ' GetFieldFromDB receives the ordering inside its condition argument and the
            ' single-row pick inside its field argument: TOP 1 in the field for SQL Server and
            ' LIMIT 1 in the condition otherwise. The result is the newest updated_at among
            ' non-deleted zones.
            sUpdatedAt = GetFieldFromDB("zones", "deleted_at IS NULL ORDER BY updated_at DESC ", g_sConn, "TOP 1 updated_at")
        Else
            sUpdatedAt = GetFieldFromDB("zones", "deleted_at IS NULL ORDER BY updated_at DESC LIMIT 1", g_sConn, "updated_at")
        End If
        Return sUpdatedAt
    End Function

    ''' <summary>
    ''' New Improved GetUsers which can search and paginate large data
    ''' </summary>
    ''' <param name="iID">The Specific User ID to get , leave this<0 to get all users</param>
    ''' <param name="sFilter"></param>
    ''' <returns></returns>
    Public Function GetUsers(iLimit As Integer, iOffset As Integer, Optional iID As Integer = -1, Optional ByRef sErr As String = "", Optional ByVal sFilter As String = "", Optional ByRef iTotalAvailable As Integer = -1, Optional ByVal bLoadUDFs As Boolean = False) As List(Of UserData) Implements IXPressEntryAPI.GetUsers
        WriteLog($"GetUsers Called iID: {iID}")
        Dim lUsers As New List(Of UserData)
        Dim oConn As DbConnection = Nothing
        Try
            oConn = NewDBConnection(g_sConn,
                          g_iConnType)
            oConn.Open()

            ' The total comes from SQL_GetUsersCount(sFilter), which does not receive iID. The
            ' total also goes back to the caller through iTotalAvailable.
            iTotalAvailable = ExecuteScalarQuery(SQL_GetUsersCount(sFilter),, oConn)

            ' An offset beyond the total is pulled back to the start of the last page. For
            ' example, total 95, limit 20 and offset 200 give Floor(95/20)*20 = 80. With iLimit 0
            ' the division is not finite, the conversion to Integer throws, and the Catch reports
            ' it in sErr.
            If iTotalAvailable < iOffset Then
                iOffset = Math.Floor(iTotalAvailable / iLimit) * iLimit
            End If
            Dim dt As DataTable = GetDataTableBySQL(SQL_GetUsers(iID, iLimit, iOffset, sFilter), oConn, Nothing, sErr)
            If dt IsNot Nothing Then
                dt.TableName = "users"
                For Each r As DataRow In dt.Rows
                    ' A row whose id is already in lUsers is skipped, so the first row for each id
                    ' wins. The check scans the whole list for every row.
                    If lUsers.Where(Function(u) u.id = r.Item("id")).Count = 0 Then
                        lUsers.Add(New UserData(r))
                    End If
                Next
            End If

            If bLoadUDFs Then
                Dim sUserUDFsSQL As String = ""
                ' - First get all the user's udfs
                If iID > -1 Then
                    sUserUDFsSQL = $"SELECT users_udfs.*, udfs.name FROM users_udfs LEFT JOIN udfs ON udfs.id = users_udfs.udf_id WHERE udfs.deleted_at Is NULL And users_udfs.deleted_at Is NULL AND users_udfs.user_id={iID} ORDER BY udfs.display_index ASC"
                Else
                    sUserUDFsSQL = $"SELECT users_udfs.*, udfs.name FROM users_udfs LEFT JOIN udfs ON udfs.id = users_udfs.udf_id WHERE udfs.deleted_at Is NULL And users_udfs.deleted_at Is NULL ORDER BY udfs.display_index ASC"
                End If

                Dim dtUsersUDFs As DataTable = GetDataTableBySQL(sUserUDFsSQL, oConn, Nothing, sErr)

                ' The Hashtable is keyed by the user_id value from each row and holds one list per
                ' user. Because the query is ordered by display_index and rows are appended in
                ' order, each list stays in display order.
                Dim hUsersToUDFs As New Hashtable
                For Each rUsersUDF As DataRow In dtUsersUDFs.Rows
                    ' - Turn this into a hash list
                    If hUsersToUDFs.ContainsKey(rUsersUDF.Item("user_id")) Then
                        Dim lUsersUDFs As List(Of UsersUDFsData) = hUsersToUDFs.Item(rUsersUDF.Item("user_id"))
                        lUsersUDFs.Add(New UsersUDFsData(rUsersUDF))
                        hUsersToUDFs.Item(rUsersUDF.Item("user_id")) = lUsersUDFs
                    Else
                        Dim lUsersUDFs As New List(Of UsersUDFsData)
                        lUsersUDFs.Add(New UsersUDFsData(rUsersUDF))
                        hUsersToUDFs.Item(rUsersUDF.Item("user_id")) = lUsersUDFs
                    End If
                Next

                ' Users with no UDF rows keep whatever lUsersUDFs their UserData already held.
                For Each oUserData In lUsers
                    If hUsersToUDFs.ContainsKey(oUserData.id) Then
                        Dim lUsersUDFs As List(Of UsersUDFsData) = hUsersToUDFs.Item(oUserData.id)
                        oUserData.lUsersUDFs = lUsersUDFs
                    End If
                Next

            End If

        Catch ex As Exception
            ' Any failure, including one during UDF loading, sets sErr. The list is still returned
            ' with the users added before the failure.
            sErr = "Failed to get Zone Occupants: " & ex.Message
        Finally
            If oConn IsNot Nothing Then
                If Not oConn.State = ConnectionState.Closed Then
                    oConn.Close()
                End If
                oConn.Dispose()
                oConn = Nothing
            End If
        End Try
        Return lUsers

    End Function

    ''' <summary>
    ''' Gets the users from teh XPress DB, and handles the incremental search,
    ''' </summary>
    ''' <param name="iUserID"></param>
    ''' <param name="iLImit"></param>
    ''' <param name="iPage"></param>
    ''' <param name="sFilter"></param>
    ''' <param name="iTotalAvailable"></param>
    ''' <returns></returns>
    Public Function GetUsersWithIncrement(iUserID As Integer, iLImit As Integer, ByRef iPage As Integer, sFilter As String,
                          ByRef iTotalAvailable As Integer, Optional ByRef sErr As String = "") As List(Of UserData) Implements IXPressEntryAPI.GetUsersWithIncrement
        Dim lUsers As New List(Of UserData)
        Dim lOut As New List(Of UserData)
        Dim iScrollerIndex As Integer = 0

        ' Passing -1 for id, limit and offset loads every matching user, and paging then happens
        ' in memory. The work grows with the number of filtered users.
        Dim dt As DataTable = GetDataTableBySQL(SQL_GetUsers(-1, -1, -1, sFilter),, Nothing, sErr)
        If dt IsNot Nothing Then
            dt.TableName = "users"
            For i As Integer = 0 To dt.Rows.Count - 1
                Dim r As DataRow = dt.Rows.Item(i)
                ' iScrollerIndex records the row position of iUserID. If the id is not found it
                ' stays 0, and the first page is returned.
                If r.Item("id") = iUserID Then
                    iScrollerIndex = i
                End If
                lUsers.Add(New UserData(r))
            Next
        End If

        iTotalAvailable = lUsers.Count
        ' A negative limit, or one larger than the total, becomes the total. This keeps the paging
        ' arithmetic and GetRange within bounds.
        If iLImit < 0 OrElse iTotalAvailable < iLImit Then
            iLImit = iTotalAvailable
        End If

        ' For example, with 45 users, limit 20 and the target at index 43: iPage = Floor(43/20) =
        ' 2, giving rows 40 to 44 with iEnd capped at 45. iPage is written back only in this
        ' branch; otherwise it keeps the caller's value.
        If iLImit > 0 AndAlso iScrollerIndex >= iLImit Then
            iPage = Math.Floor(iScrollerIndex / iLImit)
            Dim iStart As Integer = (iPage * iLImit)
            Dim iEnd As Integer = iStart + iLImit
            If iEnd > lUsers.Count Then iEnd = lUsers.Count

            For j As Integer = iStart To iEnd - 1
                lOut.Add(lUsers.Item(j))
            Next
        Else
            ' Returns the first iLImit users. With no rows, or a limit of 0, the result is an
            ' empty list.
            lOut = lUsers.GetRange(0, iLImit)
        End If

        Return lOut

    End Function


    Public Function GetBadgeActivity(iLimit As Integer, iOffset As Integer, Optional ByRef sErr As String = "") As List(Of ActivityData) Implements IXPressEntryAPI.GetBadgeActivity
        WriteLog($"GetBadgeActivity Called")
        Dim lActivity As New List(Of ActivityData)

        Dim sSQL As String = SQL_GetBadgeActivityDatatable(iLimit, iOffset)
        Dim dt As New DataTable
        ' Rows are read only when DBQueryToDataTable reports success. Each row becomes a
        ' BadgeActivityData stored in the ActivityData list.
        If DBQueryToDataTable(sSQL, dt, g_sConn, True, sErr) Then
            For Each r As DataRow In dt.Rows
                Dim oBA As New BadgeActivityData(r)
                lActivity.Add(oBA)
            Next
        End If
        If dt IsNot Nothing Then
            dt.TableName = "reader_activities"
        End If
        Return lActivity

    End Function





    ''' <summary>
    ''' Gets badge activity data from the DB, so this can under go manipulation
    ''' </summary>
    ''' <param name="iLimit"></param>
    ''' <param name="iOffset"></param>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    Public Function GetBadgeActivityDataTable(iLimit As Integer, iOffset As Integer, Optional ByRef sErr As String = "", Optional lUDFs As List(Of UDFData) = Nothing) As DataTable Implements IXPressEntryAPI.GetBadgeActivityDataTable
        WriteLog($"GetBadgeActivity Called")
        Dim sUDFExist As String = ""
        ' Each UDF adds a correlated subquery column, named after the UDF, holding that user's
        ' value. Quotes are doubled for the string literal and ] is doubled for the bracketed
        ' alias. For example, a UDF named Bob's [ID] gives the literal 'Bob''s [ID]' and the alias
        ' [Bob's [ID]]]. Each fragment ends in a comma and a line break so the fragments can be
        ' joined in a select list.
        If lUDFs IsNot Nothing AndAlso lUDFs.Count > 0 Then
            For Each oUDF As UDFData In lUDFs
                sUDFExist &= "(SELECT TOP 1 users_udfs.value FROM users_udfs LEFT JOIN udfs ON udfs.id = users_udfs.udf_id WHERE users_udfs.deleted_at IS NULL AND udfs.deleted_at IS NULL AND udfs.name='" & Replace(oUDF.name, "'", "''") & "' AND users_udfs.user_id=users.id) as [" & Replace(oUDF.name, "]", "]]") & "], " & vbCrLf
            Next
        End If
        Dim dt As DataTable = Nothing
        ' The Boolean result of DBQueryToDataTable is not checked here. The caller gets dt as it
        ' stands after the call and finds failure details in sErr.
        DBQueryToDataTable(SQL_GetBadgeActivityDatatable(iLimit, iOffset, "", False, sUDFExist), dt, g_sConn, True, sErr)
        If dt IsNot Nothing Then
            dt.TableName = "badge_activities"
        End If
        Return dt
    End Function

End Class
