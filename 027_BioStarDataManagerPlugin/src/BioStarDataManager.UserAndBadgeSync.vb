' Synchronizes BioStar users, group memberships, cards, badge types, photos and fingerprints into
' local records. It reads the BioStar REST API, maps each JSON record to BaseData objects, and
' raises update and removal events for them. Bulk syncs page through the API with limit and
' offset. Only after every page succeeds do they pass the collected records to GetDeletedRecords
' and raise removals for what it returns. Memberships, badges and pictures are added to their
' user's lstDependencies under user_id, and the methods that open a database connection close it
' in Finally.
Imports System.Data.Common
Imports System.Net.WebSockets
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RestSharp
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports WebSocket4Net

Partial Public Class BioStarDataManager
    Inherits DataManagerBase.cBaseDataManager

#Region "Synchronize Data"
    ''' <summary>
    ''' Pages through /users until the mapped users in lstMainUsers reach the reported total,
    ''' raising update events page by page and removals once at the end. Returns False as soon as a
    ''' page request yields no response, and in that case deletion detection is skipped.
    ''' lstMainUsers is ByRef and only appended to, so any users it holds on entry also count toward
    ''' the total.
    ''' </summary>
    Private Function UpdateUsersAndUserGroups(ByRef lstMainUsers As List(Of BaseData)) As Boolean
        Dim bResult As Boolean = True
        ' Starting at 1 forces the first request; the real value comes from the 'total' property
        ' of the first response.
        Dim nTotal As Integer = 1
        Dim iLimit As Integer = PAGINATION_COUNT
        Dim nOffset As Integer = 0
        Dim lstMainUserGroups As List(Of BaseData) = New List(Of BaseData)

        ' The loop ends by the count of mapped users, not by offset. Example: total 120 with a
        ' limit of 50 fetches offsets 0, 50 and 100; after the third page the list holds 120 and
        ' the loop stops. A total that cannot be parsed becomes -1 and ends the loop after that
        ' page.
        Do While lstMainUsers.Count < nTotal
            Dim objResponseObject As JObject = Me.GetBioStarAPIData("/users?limit=" & iLimit & "&offset=" & nOffset)
            Dim lstUsers As New List(Of BaseData)
            Dim lstUserGroups As New List(Of BaseData)
            ' Group lookup table keyed by external_id, reloaded on every page and passed to
            ' MapUserGroup to resolve each user's groups.
            Dim htUserGroups As Hashtable = GetTableMappingsIntoHashTable("groups", "external_id", False)

            If objResponseObject IsNot Nothing Then
                bResult = True
                For Each pToken As JProperty In CType(objResponseObject.Item("UserCollection"), JObject).Children.ToList
                    Dim oReader = pToken.CreateReader
                    Select Case pToken.Name
                        Case "total"
                            nTotal = NullToInteger(pToken.Value.ToString, -1)
                        Case "rows"
                            ' Children.Children flattens the rows property down to the individual
                            ' user objects of its array.
                            Dim lstRows As List(Of JToken) = pToken.Children.Children.ToList
                            If lstRows.Count > 0 Then
                                For Each objUser As JObject In lstRows

                                    'Create User BaseData
                                    Dim objUserData As BaseData = MapUser(objUser)

                                    If objUserData IsNot Nothing Then
                                        lstUsers.Add(objUserData)
                                    End If

                                    'Create User Group Data
                                    Dim lstUserGroupMaps As List(Of BaseData) = MapUserGroup(objUser, htUserGroups, CInt(objUserData.external_id))

                                    ' Each membership becomes a user_id dependency of its user and
                                    ' is also kept in the page's group list so it is raised
                                    ' separately.
                                    If lstUserGroupMaps IsNot Nothing Then
                                        'Manually apply dependencies because user groups depend on users
                                        For Each basGroupData As BaseData In lstUserGroupMaps
                                            objUserData.lstDependencies.Add(New BaseDataDependency("user_id", basGroupData))
                                        Next

                                        lstUserGroups.AddRange(lstUserGroupMaps)
                                    End If
                                Next
                            End If
                    End Select
                Next

                'Start batch processing
                If lstUsers.Count > 0 Then Me.RaiseUsersUpdated(lstUsers)
                ' On each page, users are raised before their memberships.
                If lstUserGroups.Count > 0 Then Me.RaiseGroupsUsersUpdated(lstUserGroups)

                ' The accumulated lists feed deletion detection after the loop; lstUsers is
                ' emptied here and is also recreated at the top of each iteration.
                lstMainUsers.AddRange(lstUsers)
                lstMainUserGroups.AddRange(lstUserGroups)
                lstUsers.Clear()
            Else
                ' A missing response aborts paging and marks the run as failed.
                bResult = False
                Exit Do
            End If

            ' The offset advances by the limit no matter how many rows the page returned.
            nOffset += iLimit
        Loop

        ' Removals run only after every page was read, because GetDeletedRecords receives the full
        ' collected users and memberships.
        If bResult Then
            Dim lstDeletedRecords As List(Of BaseData) = GetDeletedRecords("users", lstMainUsers)

            If lstDeletedRecords IsNot Nothing AndAlso lstDeletedRecords.Count > 0 Then
                Me.RaiseUsersRemoved(lstDeletedRecords)
            End If

            ' Memberships are checked against the groups_users table separately from users.
            Dim lstDeletedGroupUserRecords As List(Of BaseData) = GetDeletedRecords("groups_users", lstMainUserGroups)

            If lstDeletedGroupUserRecords IsNot Nothing AndAlso lstDeletedGroupUserRecords.Count > 0 Then
                Me.RaiseGroupsUsersRemoved(lstDeletedGroupUserRecords)
            End If
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Refreshes one BioStar user by id. It appends the user, its group memberships and its cards
    ''' to lstObjects for the caller and raises the picture update directly. It then raises removals
    ''' for this user's stored group links and badges that BioStar no longer returns. Returns False
    ''' when the API gives no User object or any step throws, logging the message; a userId of zero
    ''' or less does nothing and returns True.
    ''' </summary>
    Private Function UpdateUser(ByRef lstObjects As List(Of BaseData), userId As Integer)
        Dim bResult As Boolean = True
        Dim conn As DbConnection = Nothing
        Dim objPictureData As PictureData = Nothing
        Dim objUserData As UserData = Nothing
        Dim lstDeletedGroupsUsers As List(Of BaseData) = New List(Of BaseData)
        Dim lstDeletedBadges As List(Of BaseData) = New List(Of BaseData)

        Try
            If userId > 0 Then
                ' Single-user endpoint; the user JSON is read from its User property.
                Dim objResponseObject As JObject = Me.GetBioStarAPIData($"/users/{userId}")

                If objResponseObject IsNot Nothing AndAlso objResponseObject.ContainsKey("User") Then
                    Dim objUser As JObject = CType(objResponseObject.Item("User"), JObject)

                    'Create User BaseData
                    objUserData = MapUser(objUser)

                    If objUserData IsNot Nothing Then
                        lstObjects.Add(objUserData)
                    End If

                    ' One connection is shared by the group lookup and the stale-record queries
                    ' below, and is closed in Finally.
                    conn = g_dbConn.CreateDbConnection()
                    conn.Open()

                    ''****************************************************************************************
                    'Create User Group Data
                    Dim htUserGroups As Hashtable = GetTableMappingsIntoHashTable("groups", "external_id", True, conn)
                    ' Memberships are built from the user's BioStar external_id and the group
                    ' table loaded on this connection.
                    Dim userGroupData As List(Of BaseData) = MapUserGroup(objUser, htUserGroups, CInt(objUserData.external_id))

                    If userGroupData IsNot Nothing Then
                        'Manually apply dependencies because user groups depend on users
                        For Each basUserData As BaseData In userGroupData
                            objUserData.lstDependencies.Add(New BaseDataDependency("user_id", basUserData))
                        Next

                        lstObjects.AddRange(userGroupData)
                    End If

                    ''****************************************************************************************
                    If objUser.ContainsKey("cards") Then
                        ''****************************************************************************************
                        'Create Badge BaseData
                        Dim lstCards As JArray = CType(objUser.Item("cards"), JArray)

                        ' Each card becomes a badge. Unlike UpdateBadges, MapBadges gets no user
                        ' table here; the badge is instead added to the user as a user_id
                        ' dependency.
                        For Each objCard As JObject In lstCards
                            Dim objBadgeData As BadgeData = MapBadges(objCard, Nothing)

                            If objBadgeData IsNot Nothing Then
                                ' The badge's invalid value follows the user's active state: empty
                                ' for an active user, DISABLED_USER for an inactive one.
                                If objUserData.active Then
                                    objBadgeData.invalid = ""
                                Else
                                    objBadgeData.invalid = DISABLED_USER
                                End If
                                lstObjects.Add(objBadgeData)
                                objUserData.lstDependencies.Add(New BaseDataDependency("user_id", objBadgeData))
                            End If
                        Next
                    End If

                    ''****************************************************************************************
                    ' Process groups_users and badges that were deleted by using 
                    ' external_id of active groups_users or badges on DB that were active on BioStar

                    'Get User ID from external_id
                    Dim sSql As String = "SELECT id
                                         FROM users 
                                         WHERE external_id =@externalid
                                           AND deleted_at IS NULL"
                    Dim lstParams As New List(Of DbParameter)
                    ' The local user row is matched by the GetExternalIDPrefix value joined
                    ' directly to the BioStar id, among rows not soft-deleted; GetFieldFromDB
                    ' falls back to -1 when nothing matches, which skips the stale checks.
                    lstParams.Add(g_dbConn.NewDbParameter("externalid", DbType.String, GetExternalIDPrefix() & userId))
                    objUserData.id = g_dbConn.GetFieldFromDB(sSql, lstParams, "", "id", -1, conn, Nothing)

                    ' Get Group Id from group_users using external_id and user_id
                    If objUserData.id > 0 Then

                        'because of too many params issue, we're dumping all external_ids directly into the SQL command
                        '    3 GB being used when 4-10k params are used

                        'Compare external_ids of groups_users from database against external_ids of current user groups returned by biostar
                        Dim sSqlGroupsUsers As String = "SELECT id, user_id, group_id, external_id 
                                         FROM groups_users 
                                         WHERE external_id IS NOT NULL 
                                           AND user_id = {0} 
                                           AND deleted_at IS NULL 
                                           AND external_id NOT IN ({1})"
                        ' The NOT IN list is built from every GroupUserData in lstObjects, each
                        ' given the external-id prefix and quoted with embedded single quotes
                        ' doubled. Any stored active link for this user whose external_id is
                        ' absent from that list is returned. Entries the caller placed in
                        ' lstObjects before this call also count as present.
                        sSqlGroupsUsers = String.Format(sSqlGroupsUsers, objUserData.id, String.Join(",", lstObjects.OfType(Of GroupUserData).Select(Function(ug) "'" & Replace(GetExternalIDPrefix() & ug.external_id, "'", "''") & "'")))

                        Dim dtGroupsUsers As DataTable = g_dbConn.GetDataTableBySQL(sSqlGroupsUsers, conn, , "")
                        If dtGroupsUsers IsNot Nothing Then
                            ' Only id and external_id are copied into each removal record.
                            For Each oRow As DataRow In dtGroupsUsers.Rows
                                Dim oGroupUser As New GroupUserData
                                oGroupUser.id = NullToInteger(oRow("id"), -1)
                                oGroupUser.external_id = NullToString(oRow("external_id"), "")

                                lstDeletedGroupsUsers.Add(oGroupUser) 'Add to deleted group users to be processed by the device
                            Next
                        End If

                        'Compare external_ids of badges from database against badge numbers of cards returned by biostar (cards assigned to this user)
                        Dim sSqlBadges As String = "SELECT id, badge_no, user_id, external_id 
                                     FROM badges 
                                     WHERE external_id IS NOT NULL 
                                       AND user_id = {0} 
                                       AND deleted_at IS NULL 
                                       AND badge_no NOT IN ({1})"
                        ' Badges are compared by badge_no, without any prefix, against every
                        ' BadgeData in lstObjects, not by external_id.
                        sSqlBadges = String.Format(sSqlBadges, objUserData.id, String.Join(",", lstObjects.OfType(Of BadgeData).Select(Function(b) "'" & Replace(b.badge_no, "'", "''") & "'")))

                        Dim dtBadges As DataTable = g_dbConn.GetDataTableBySQL(sSqlBadges, conn, , "")
                        If dtBadges IsNot Nothing Then
                            For Each oRow As DataRow In dtBadges.Rows
                                Dim oBadge As New BadgeData
                                oBadge.id = NullToInteger(oRow("id"), -1)
                                oBadge.badge_no = NullToString(oRow("badge_no"), "")
                                oBadge.external_id = NullToString(oRow("external_id"), "")

                                lstDeletedBadges.Add(oBadge) 'Add to deleted badges to be processed by the device
                            Next
                        End If
                    End If

                    'Add pictures to list if there is one
                    If objUser.ContainsKey("photo") Then
                        Dim lstPictures As List(Of BaseData) = New List(Of BaseData)
                        ' The picture is mapped with the user record, added as a user_id
                        ' dependency and raised at once, unlike the other records, which are left
                        ' in lstObjects.
                        objPictureData = MapPictureData(objUser, objUserData)

                        If objPictureData IsNot Nothing Then
                            lstPictures.Add(objPictureData)
                            objUserData.lstDependencies.Add(New BaseDataDependency("user_id", objPictureData))
                        End If

                        If lstPictures.Count > 0 Then
                            Me.RaisePicturesUpdated(lstPictures)
                        End If
                    End If
                    ''****************************************************************************************

                Else
                    bResult = False
                    ' A missing user is logged and reported as failure without throwing.
                    RaiseLoggedEvent("No data recieved from BioStar for user " & userId, LOG_TYPE.Error)
                End If
            End If

            ' Removal events come after the main block, so they fire only when nothing above
            ' threw; both lists stay empty when the user has no local row.
            If lstDeletedBadges.Count > 0 Then
                Me.RaiseBadgesRemoved(lstDeletedBadges)
            End If

            If lstDeletedGroupsUsers.Count > 0 Then
                Me.RaiseGroupsUsersRemoved(lstDeletedGroupsUsers)
            End If
        Catch ex As Exception
            bResult = False
            RaiseLoggedEvent($"Failed to update users from events: {ex.Message}", LOG_TYPE.Error)
        Finally
            ' Finally releases the connection on success and failure alike.
            If conn IsNot Nothing Then
                If conn.State <> ConnectionState.Closed Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Selects stored users whose external_data_2 marks a photo or fingerprint, fetches each one
    ''' from the API and maps the requested media. It raises updates for everything collected, then
    ''' raises removals for whatever GetDeletedRecords returns against the collected lists. Returns
    ''' False when any step throws.
    ''' </summary>
    Private Function UpdatePhotosAndFingerPrints() As Boolean
        Dim bResult As Boolean = True
        Dim conn As DbConnection = Nothing
        Dim transaction As DbTransaction = Nothing
        Dim lstFingerPrints As New List(Of BaseData)
        Dim lstPictures As New List(Of BaseData)
        Dim lstDelFingerPrints As New List(Of BaseData)
        Dim lstDelPictures As New List(Of BaseData)
        Dim sError As String = ""

        Dim nRecordCounter As Integer = 0

        ' Returning here when both options are off also keeps the SQL below from ending at the
        ' open parenthesis with no condition.
        If Not m_bDownloadFingerprints AndAlso Not m_bDownloadPictures Then Return True 'Skip if not requested

        Try
            conn = g_dbConn.CreateDbConnection()
            conn.Open()

            'Get users only if pictures or fingerprints are not updated.
            Dim sSql As String = "select * from users 
where external_id IS NOT NULL and external_id <> '' and deleted_at IS NULL
and ("

            ' The filter matches marker substrings inside external_data_2: both markers joined
            ' with OR when both downloads are on, otherwise only the requested one.
            If m_bDownloadFingerprints And m_bDownloadPictures Then
                sSql = sSql & "external_data_2 like '%photo_exists=1%' or external_data_2 like '%fingerprint_exists=1%')"
            Else
                If m_bDownloadPictures Then
                    sSql = sSql & "external_data_2 like '%photo_exists=1%')"
                ElseIf m_bDownloadFingerprints Then
                    sSql = sSql & "external_data_2 like '%fingerprint_exists=1%')"
                End If

            End If

            Dim lstRows As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSql, conn, transaction, sError)

            If lstRows IsNot Nothing AndAlso lstRows.Count > 0 Then
                ' Each row is checked for markers again, because the query may return a row that
                ' carries only one marker while both options are on.
                For Each oRow In lstRows
                    Dim oUserData As New UserData(oRow)
                    Dim bHasPhoto As Boolean = oUserData.external_data_2.Contains("photo_exists=1")
                    Dim bHasFingerPrint As Boolean = oUserData.external_data_2.Contains("fingerprint_exists=1")

                    If bHasPhoto OrElse bHasFingerPrint Then
                        'Get User information using external_id
                        If Not String.IsNullOrEmpty(oUserData.external_id) Then
                            Dim sCommand As String
                            ' RemoveDMPrefix turns the stored external_id back into the BioStar
                            ' user id for the endpoint.
                            sCommand = "/users/" & RemoveDMPrefix(oUserData.external_id)
                            Dim oUser As JObject = CType(Me.GetBioStarAPIData(sCommand).Item("User"), JObject)

                            Dim oPictureData As PictureData = Nothing
                            Dim lstTempFingerPrints As New List(Of FingerprintData)

                            ' A medium is mapped only when its option is on and the user's marker
                            ' says it exists; fingerprint mapping reports errors through sError.
                            If m_bDownloadPictures Then
                                If bHasPhoto Then
                                    oPictureData = MapPictureData(oUser, oUserData)
                                End If
                            End If
                            If m_bDownloadFingerprints Then
                                If bHasFingerPrint Then
                                    lstTempFingerPrints = MapFingerPrintData(oUser, oUserData, sError)
                                End If
                            End If

                            If oPictureData IsNot Nothing Then
                                lstPictures.Add(oPictureData)
                            End If

                            If lstTempFingerPrints IsNot Nothing AndAlso lstTempFingerPrints.Count > 0 Then
                                lstFingerPrints.AddRange(lstTempFingerPrints)
                            End If
                        End If

                        ' The counter advances for every marked row, including ones skipped for an
                        ' empty external_id, and progress is logged every 100 rows, e.g. 100/350,
                        ' 200/350, 300/350.
                        nRecordCounter += 1

                        If nRecordCounter Mod 100 = 0 Then
                            RaiseLoggedEvent("Retrieving Biostar Personnel Data " & nRecordCounter & "/" & lstRows.Count, LOG_TYPE.INFORMATION)
                        End If
                    End If
                Next
            End If

            ' All pictures and fingerprints are raised in one batch, after every user has been
            ' fetched.
            If m_bDownloadPictures AndAlso lstPictures.Count > 0 Then
                Me.RaisePicturesUpdated(lstPictures)
            End If

            If m_bDownloadFingerprints AndAlso lstFingerPrints.Count > 0 Then
                RaiseFingerPrintsUpdated(lstFingerPrints)
            End If

            ' Deletion checks run only for enabled media, so turning an option off raises no
            ' removals for that table.
            If m_bDownloadPictures Then
                lstDelPictures = GetDeletedRecords("pictures", lstPictures)
            End If

            If m_bDownloadFingerprints Then
                lstDelFingerPrints = GetDeletedRecords("fingerprints", lstFingerPrints)
            End If

            If lstDelPictures.Count > 0 Then Me.RaisePicturesRemoved(lstDelPictures)
            If lstDelFingerPrints.Count > 0 Then Me.RaiseFingerPrintsRemoved(lstDelFingerPrints)

            If transaction IsNot Nothing Then
                transaction.Commit()
            End If

        Catch ex As Exception
            'Exception processing
            bResult = False
            If transaction IsNot Nothing Then
                transaction.Rollback()
            End If

        Finally
            If transaction IsNot Nothing Then
                transaction.Dispose()
            End If

            If conn IsNot Nothing Then
                If conn.State <> ConnectionState.Closed Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Calls MapBadgeTypes with the indices 0 through 3, keeps the non-null results and raises them
    ''' in one update. Returns False and logs when mapping throws; no removals are computed.
    ''' </summary>
    Private Function UpdateBadgeTypes() As Boolean
        Dim bResult As Boolean = True
        Dim lstMainBadgeTypes As List(Of BaseData) = New List(Of BaseData)
        Dim i As Integer = 0

        Try
            While i < 4
                Dim objBadgeTypeData As BadgeTypeData = MapBadgeTypes(i)
                If objBadgeTypeData IsNot Nothing Then lstMainBadgeTypes.Add(objBadgeTypeData)
                i += 1
            End While

            If lstMainBadgeTypes.Count > 0 Then
                Me.RaiseBadgeTypesUpdated(lstMainBadgeTypes)
            End If
        Catch ex As Exception
            bResult = False
            RaiseLoggedEvent("Failed to Update Badge Types" & ex.Message, LOG_TYPE.Error)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Loads a local user table and a badge-type table, then pages through assigned cards from
    ''' BioStar, mapping each with MapBadges and raising updates page by page. If all pages were
    ''' read, it raises removals for what GetDeletedRecords returns against the full list. Returns
    ''' False if the tables fail to load, a page response is missing, or no page was read.
    ''' </summary>
    Private Function UpdateBadges() As Boolean
        Dim htUsers As Hashtable = New Hashtable
        Dim htBadgeTypes As Hashtable = New Hashtable
        ' Starts False and becomes True only once a page is received.
        Dim bResult As Boolean = False
        Dim lstMainBadges As List(Of BaseData) = New List(Of BaseData)

        Dim nTotal As Integer = 1
        Dim iLimit As Integer = PAGINATION_COUNT
        Dim nOffset As Integer = 0

        Dim conn As DbConnection = Nothing
        Dim sSql As String
        Dim dtUserTable As DataTable

        Try
            conn = g_dbConn.CreateDbConnection()
            conn.Open()

            'Prepare Hashtable
            sSql = "Select external_id, id, active FROM users WHERE external_id Is Not NULL "
            ' The user table is keyed by the raw external_id value and holds id, active flag and
            ' external_id. The query has no deleted_at condition, and a repeated external_id
            ' leaves the last row in the table.
            dtUserTable = g_dbConn.GetDataTableBySQL(sSql, conn, , "")
            If dtUserTable IsNot Nothing Then
                If dtUserTable.Rows.Count > 0 Then
                    For Each oRow As DataRow In dtUserTable.Rows
                        Dim oUser As New UserData
                        oUser.id = NullToInteger(oRow("id"), -1)
                        oUser.active = NullToBoolean(oRow("active"))
                        oUser.external_id = NullToString(oRow("external_id"), "")
                        htUsers(oRow("external_id")) = oUser
                    Next
                End If
            End If

            ' Badge types keyed by name, loaded on the same connection before it is closed.
            htBadgeTypes = GetTableMappingsIntoHashTable("badge_types", "name", False, conn)

        Catch ex As Exception
            RaiseLoggedEvent("Failed to populate hashtables for badge mapping " & ex.Message, LOG_TYPE.Error)
            ' Failing to build the tables stops the sync before any API call; Finally still closes
            ' the connection.
            Return False
        Finally
            If conn IsNot Nothing Then
                If conn.State <> ConnectionState.Closed Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        Dim lstBadges As List(Of BaseData) = New List(Of BaseData)
        ' Paging here runs by offset: total 120 with a limit of 50 requests offsets 0, 50 and 100,
        ' then 150 ends the loop. nTotal starts at 1 so the first request always runs.
        Do While nOffset < nTotal
            Dim objResponseObject As JObject = Me.GetBioStarAPIData("/cards/assigned?limit=" & iLimit & "&offset=" & nOffset)

            If objResponseObject IsNot Nothing Then
                bResult = True

                For Each pToken As JProperty In CType(objResponseObject.Item("CardCollection"), JObject).Children.ToList
                    Dim oReader = pToken.CreateReader
                    Select Case pToken.Name
                        Case "total"
                            nTotal = NullToInteger(pToken.Value.ToString, -1)
                        Case "rows"
                            Dim lstRows As List(Of JToken) = pToken.Children.Children.ToList
                            If lstRows.Count > 0 Then
                                For Each objBadge As JObject In lstRows
                                    ' The local user table is handed to MapBadges for each card;
                                    ' cards it maps to Nothing are dropped.
                                    Dim objBadgeData As BaseData = MapBadges(objBadge, htUsers)

                                    If objBadgeData IsNot Nothing Then lstBadges.Add(objBadgeData)
                                Next
                            End If
                    End Select
                Next

                'Start batch processing
                If lstBadges.Count > 0 Then Me.RaiseBadgesUpdated(lstBadges)

                ' lstBadges is declared outside the loop, so each page's badges are moved into the
                ' full list and the page list is emptied before the next request.
                lstMainBadges.AddRange(lstBadges)
                lstBadges.Clear()
            Else
                bResult = False
                Exit Do
            End If

            nOffset += iLimit
        Loop

        ' A failed page request sets bResult to False, so removal detection runs only after a
        ' complete download.
        If bResult Then
            Dim lstDeletedRecords As List(Of BaseData) = GetDeletedRecords("badges", lstMainBadges)

            If lstDeletedRecords IsNot Nothing AndAlso lstDeletedRecords.Count > 0 Then
                Me.RaiseBadgesRemoved(lstDeletedRecords)
            End If
        End If

        Return bResult
    End Function

#End Region

End Class
