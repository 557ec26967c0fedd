' Pulls companies, users, pictures, badges and user-group links from the Evmeria APACS REST API
' and hands them to the base data manager as update and removal events. The company, user, badge
' and group methods share one paging pattern: they request a page with a serialized SimpleFilter,
' read TotalCount and Records from the reply, map each record, raise an updated event per page,
' and gather every mapped record. After the loop, and only if every page arrived, they pass the
' gathered list to GetDeletedRecords to raise removals. Users, badges and group links are mapped
' against external-ID hash tables read from the local companies, users, badge_types and groups
' tables, so each lookup only finds rows already stored there when it runs. UpdatePictures walks a
' list of UserData such as the one UpdateUsers fills through its ByRef list.
Imports System.Data.Common
Imports DataManagerBase
Imports Microsoft.AspNet.SignalR.Client
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RestSharp
Imports Ralvaria
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Partial Public Class EvmeriaAPACSDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' Pages through /cardholdergroup, maps each record with MapCompany and raises CompaniesUpdated
    ''' once per page. It returns True only when every page was fetched. There is no exception
    ''' handler here, so a throw from the API call or the mapping reaches the caller.
    ''' </summary>
    Private Function UpdateCompanies() As Boolean
        Dim bResult As Boolean = False

        Dim lstCompanies As New List(Of BaseData)
        ' iTotalRecords starts at 1 so that the loop makes the first request; it is then replaced
        ' by the TotalCount of each reply. With TotalCount 250 and a page size of 100, requests
        ' start at 0, 100 and 200, and the loop stops once 250 records have been counted.
        Dim iTotalRecords As Integer = 1
        Dim iRecordsDownloaded As Integer = 0
        While iRecordsDownloaded < iTotalRecords
            ' Start is the number of records already counted, so each request asks for the next
            ' slice.
            Dim objPagination As Evmeria.APACS.API.SimpleFilter = New Evmeria.APACS.API.SimpleFilter With {.Start = iRecordsDownloaded, .Count = PAGINATION_COUNT}
            Dim strPagination As String = JsonConvert.SerializeObject(objPagination)
            Dim jData As JObject = GetEvmeriaAPIData("/cardholdergroup?filter=" & strPagination)
            Dim lstMappedCompanies As New List(Of BaseData)
            If jData IsNot Nothing Then
                bResult = True
                For Each jProperty As JProperty In jData.Children.ToList
                    jProperty.CreateReader()
                    Select Case jProperty.Name
                        Case "TotalCount"
                            iTotalRecords = NullToInteger(jProperty.Value.ToString, -1)
                        Case "Records"
                            Dim oProperties As Array = jProperty.Value.ToArray()
                            ' The count advances by the size of the returned array, not by the
                            ' size requested, so a short last page still lands exactly on
                            ' TotalCount. Records that fail to map are counted here too.
                            iRecordsDownloaded += oProperties.Length
                            If oProperties.Length > 0 Then
                                For Each jRecord As JObject In jProperty.Values
                                    ' Records for which MapCompany returns Nothing are counted as
                                    ' downloaded but not kept, so they are also left out of the
                                    ' list given to GetDeletedRecords.
                                    Dim objMapped As BaseData = MapCompany(jRecord)
                                    If objMapped IsNot Nothing Then
                                        lstMappedCompanies.Add(objMapped)
                                    End If
                                Next
                            End If
                    End Select
                Next
                If lstMappedCompanies.Count > 0 Then
                    RaiseCompaniesUpdated(lstMappedCompanies)
                End If
                ' lstCompanies keeps the results of every page for the removal check after the
                ' loop, while lstMappedCompanies holds only the current page.
                lstCompanies.AddRange(lstMappedCompanies)
                lstMappedCompanies.Clear()
            Else
                ' A failed fetch ends paging, and bResult False then skips removal detection.
                bResult = False
                Exit While
            End If
        End While
        If bResult Then
            ' The "companies" table name and the full list of this run go to GetDeletedRecords,
            ' and its result drives CompaniesRemoved.
            Dim lstDeletedRecords As List(Of BaseData) = GetDeletedRecords("companies", lstCompanies, True, Nothing)
            If lstDeletedRecords IsNot Nothing AndAlso lstDeletedRecords.Count > 0 Then
                RaiseCompaniesRemoved(lstDeletedRecords)
            End If
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Fetches cardholders page by page and appends each mapped user to the caller's list. Because
    ''' the list is passed ByRef, the caller keeps the full set afterwards. Any exception is logged
    ''' and makes the method return False.
    ''' </summary>
    Private Function UpdateUsers(ByRef lstMainUsers As List(Of BaseData)) As Boolean
        Dim bResult As Boolean = False

        Dim iTotalRecords As Integer = 1
        Dim iRecordsDownloaded As Integer = 0
        Dim externalCompaniesIDs As New Hashtable
        Try
            ' External company IDs are loaded once, before paging, and passed to MapUser for every
            ' record. The hash table reflects the companies table at this moment, so companies
            ' stored by UpdateCompanies are only included if it ran first.
            externalCompaniesIDs = GetTableMappingsIntoHashTable("companies", "external_id", False, Nothing, Nothing)
            While iRecordsDownloaded < iTotalRecords
                Dim jData As JObject = Nothing
                ' With m_bPullOnlyActiveUsers set, users come from /cardissue filtered on Active
                ' Eq True and paged by BADGES_PER_QUERY. Otherwise they come from /cardholder,
                ' paged by USERS_PER_QUERY.
                If m_bPullOnlyActiveUsers Then
                    Dim filterRequest As New Evmeria.APACS.API.SimpleFilter With {.Start = iRecordsDownloaded, .Count = BADGES_PER_QUERY}
                    Dim filterExp1 As New Evmeria.APACS.API.TApExpression With {.Property = "Active", .Operation = "Eq", .Value = True}
                    Dim lstExpns As New List(Of Evmeria.APACS.API.TApExpression)
                    lstExpns.Add(filterExp1)
                    filterRequest.Expressions = lstExpns
                    Dim strFilterRequest As String = JsonConvert.SerializeObject(filterRequest)
                    jData = GetEvmeriaAPIData("/cardissue?filter=" & strFilterRequest)
                Else
                    Dim objPagination As Evmeria.APACS.API.SimpleFilter = New Evmeria.APACS.API.SimpleFilter With {.Start = iRecordsDownloaded, .Count = USERS_PER_QUERY}
                    Dim strPagination As String = JsonConvert.SerializeObject(objPagination)
                    jData = GetEvmeriaAPIData("/cardholder?filter=" & strPagination)
                End If
                Dim lstUsers As New List(Of BaseData)
                If jData IsNot Nothing Then
                    bResult = True
                    For Each jProperty As JProperty In jData.Children.ToList
                        jProperty.CreateReader()
                        Select Case jProperty.Name
                            Case "TotalCount"
                                iTotalRecords = NullToInteger(jProperty.Value.ToString, -1)
                            Case "Records"
                                Dim oProperties As Array = jProperty.Value.ToArray()
                                iRecordsDownloaded += oProperties.Length
                                If oProperties.Length > 0 Then
                                    For Each jRecord As JObject In jProperty.Values
                                        ' A card issue record carries its holder under Owner, and
                                        ' unwrapping it gives MapUser a cardholder-shaped object.
                                        ' A card issue without Owner is mapped as it stands. Each
                                        ' active card issue yields one mapped record, so a holder
                                        ' with two active issues is mapped twice.
                                        If m_bPullOnlyActiveUsers AndAlso IsJsonContainsKey(jRecord, "Owner") Then
                                            jRecord = jRecord.Item("Owner")
                                        End If
                                        Dim objMapped As BaseData = MapUser(jRecord, externalCompaniesIDs)
                                        If objMapped IsNot Nothing Then
                                            lstUsers.Add(objMapped)
                                        End If
                                    Next
                                End If
                        End Select
                    Next
                    If lstUsers.Count > 0 Then
                        RaiseUsersUpdated(lstUsers, Nothing)
                    End If
                    ' The page is added to the caller's list even when it is empty. This list is
                    ' both the input to the removal check and the caller's result.
                    lstMainUsers.AddRange(lstUsers)
                    lstUsers.Clear()
                Else
                    bResult = False
                    Exit While
                End If
            End While
            If bResult Then
                ' lstMainUsers also holds whatever the caller put in it before the call, and that
                ' content takes part in the users removal check.
                Dim lstDeletedRecords As List(Of BaseData) = GetDeletedRecords("users", lstMainUsers, True, Nothing)
                If lstDeletedRecords IsNot Nothing AndAlso lstDeletedRecords.Count > 0 Then
                    RaiseUsersRemoved(lstDeletedRecords)
                End If
            End If
        Catch ex As Exception
            bResult = False
            RaiseLoggedEvent("Failed to Get Users " & ex.Message, LOG_TYPE.ERROR)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Downloads one image for each user that has both external_id and external_data, using
    ''' external_data as the BlobId query value, and raises PicturesUpdated in batches of
    ''' PICTURES_PER_UPDATE. Every element must be a UserData because the For Each casts it. An
    ''' element of another type throws, which ends the loop in the Catch.
    ''' </summary>
    Private Function UpdatePictures(ByRef lstUsers As List(Of BaseData)) As Boolean
        ' This starts True, unlike the other methods, because an empty user list is not a failure.
        ' Any image reply that is Nothing turns it False for the rest of the run, while later
        ' users are still fetched.
        Dim bResult As Boolean = True

        Dim lstPicturesIDs As New List(Of BaseData)
        Dim lstPictures As New List(Of BaseData)
        Try
            Dim iProgress As Integer = 0
            If lstUsers IsNot Nothing AndAlso lstUsers.Count > 0 Then
                For Each user As UserData In lstUsers
                    iProgress += 1
                    RaiseLoggedEvent("Downloading picture " & iProgress.ToString & "/" & lstUsers.Count.ToString, LOG_TYPE.DEBUG)
                    If user.external_id IsNot Nothing AndAlso user.external_data IsNot Nothing Then 'note external_data contains picture blobid
                        Dim jData As JObject = GetEvmeriaAPIData("/cardholderimage/" & user.external_id & "?BlobId=" & user.external_data & "&type=1")
                        ' The reply is passed to MapPictureData even when it is Nothing. A Nothing
                        ' picture is only logged, and no ID is recorded for it.
                        If jData Is Nothing Then bResult = False
                        Dim objPicture As PictureData = MapPictureData(jData, user)
                        If objPicture IsNot Nothing Then
                            lstPictures.Add(objPicture)
                            ' Only the external_id is kept for the removal check, so the full
                            ' pictures do not have to stay in memory after each batch is raised.
                            lstPicturesIDs.Add(New BaseData With {.external_id = objPicture.external_id})
                        Else
                            RaiseLoggedEvent("Requested picture not found", LOG_TYPE.DEBUG)
                        End If

                        ' Batching example: with PICTURES_PER_UPDATE of 50 and 120 pictures, two
                        ' batches of 50 are raised here and the last 20 after the loop.
                        If lstPictures.Count >= PICTURES_PER_UPDATE Then
                            RaisePicturesUpdated(lstPictures)
                            lstPictures.Clear()
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            bResult = False
            RaiseLoggedEvent("Failed to Get Pictures Data " & ex.Message, LOG_TYPE.ERROR)
        End Try

        ' This flush runs after the Try block, so it also sends pictures that were gathered before
        ' an exception.
        If lstPictures.Count > 0 AndAlso lstPictures.Count < PICTURES_PER_UPDATE Then
            RaisePicturesUpdated(lstPictures)
            lstPictures.Clear()
        End If

        ' A failed image fetch or an exception suppresses picture removals for this run.
        If bResult Then
            Dim lstDeletedRecords As List(Of BaseData) = GetDeletedRecords("pictures", lstPicturesIDs, True, Nothing)
            If lstDeletedRecords IsNot Nothing AndAlso lstDeletedRecords.Count > 0 Then
                RaisePicturesRemoved(lstDeletedRecords)
            End If
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Loads the user and badge-type external-ID tables over one short-lived connection, then pages
    ''' through /cardissue and maps each record with MapBadges against those tables.
    ''' </summary>
    Private Function UpdateBadges() As Boolean
        Dim externalUserIDs As New Hashtable
        Dim badgeTypesExternalIDs As New Hashtable
        Dim dbConnection As DbConnection = Nothing
        Dim bResult As Boolean = False
        Dim lstMainBadges As New List(Of BaseData)
        Dim iTotalRecords As Integer = 1
        Dim iRecordsDownloaded As Integer = 0
        Try
            ' The connection serves only the two mapping reads and is closed in the Finally before
            ' any API call. If opening it or either read throws, the error is logged and paging
            ' still runs with whatever tables were filled, which may be the empty ones created
            ' above.
            dbConnection = g_dbConn.CreateDbConnection("")
            dbConnection.Open()
            externalUserIDs = GetTableMappingsIntoHashTable("users", "external_id", False, dbConnection, Nothing)
            badgeTypesExternalIDs = GetTableMappingsIntoHashTable("badge_types", "external_id", False, dbConnection, Nothing)
        Catch ex As Exception
            RaiseLoggedEvent("Error on UpdateBadges : " & ex.Message, LOG_TYPE.ERROR)
        Finally
            If dbConnection IsNot Nothing Then
                If dbConnection.State <> Data.ConnectionState.Closed Then
                    dbConnection.Close()
                    dbConnection.Dispose()
                End If
                dbConnection = Nothing
            End If
        End Try
        Try
            While iRecordsDownloaded < iTotalRecords
                Dim strFilterRequest As String = Nothing
                ' m_bPullOnlyActiveBadges adds the Active Eq True expression. Both branches page
                ' with BADGES_PER_QUERY, so the paging arithmetic is the same either way.
                If m_bPullOnlyActiveBadges Then
                    Dim filterRequest As New Evmeria.APACS.API.SimpleFilter With {.Start = iRecordsDownloaded, .Count = BADGES_PER_QUERY}
                    Dim filterExp1 As New Evmeria.APACS.API.TApExpression With {.Property = "Active", .Operation = "Eq", .Value = True}
                    Dim lstExpns As New List(Of Evmeria.APACS.API.TApExpression)
                    lstExpns.Add(filterExp1)
                    filterRequest.Expressions = lstExpns
                    strFilterRequest = JsonConvert.SerializeObject(filterRequest)
                Else
                    Dim objPagination As Evmeria.APACS.API.SimpleFilter = New Evmeria.APACS.API.SimpleFilter With {.Start = iRecordsDownloaded, .Count = BADGES_PER_QUERY}
                    strFilterRequest = JsonConvert.SerializeObject(objPagination)
                End If

                Dim jData As JObject = GetEvmeriaAPIData("/cardissue?filter=" & strFilterRequest)
                Dim lstBadges As New List(Of BaseData)
                If jData IsNot Nothing Then
                    bResult = True
                    For Each jProperty As JProperty In jData.Children.ToList
                        jProperty.CreateReader()
                        Select Case jProperty.Name
                            Case "TotalCount"
                                ' TotalCount is re-read on every page, so the loop bound follows
                                ' the latest reply.
                                iTotalRecords = NullToInteger(jProperty.Value.ToString, -1)
                            Case "Records"
                                Dim oProperties As Array = jProperty.Value.ToArray()
                                iRecordsDownloaded += oProperties.Length
                                If oProperties.Length > 0 Then
                                    For Each jRecord As JObject In jProperty.Values
                                        Dim objMapped As BadgeData = MapBadges(jRecord, externalUserIDs, badgeTypesExternalIDs)
                                        If objMapped IsNot Nothing Then
                                            lstBadges.Add(objMapped)
                                        End If
                                    Next
                                End If
                        End Select
                    Next
                    If lstBadges.Count > 0 Then
                        RaiseBadgesUpdated(lstBadges)
                    End If
                    lstMainBadges.AddRange(lstBadges)
                    lstBadges.Clear()
                Else
                    bResult = False
                    Exit While
                End If
            End While
            If bResult Then
                ' Every badge of this run is checked against the badges table, and the records
                ' that GetDeletedRecords returns are raised as BadgesRemoved.
                Dim lstDeletedRecords As List(Of BaseData) = GetDeletedRecords("badges", lstMainBadges, True, Nothing)
                If lstDeletedRecords IsNot Nothing AndAlso lstDeletedRecords.Count > 0 Then
                    RaiseBadgesRemoved(lstDeletedRecords)
                End If
            End If
        Catch ex As Exception
            bResult = False
            RaiseLoggedEvent("Failed to Get Badges " & ex.Message, LOG_TYPE.ERROR)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Derives user-to-group links from card issues. For each card issue, every entry in its
    ''' AccessLevels array is mapped together with the Id of the issue's Owner by MapGroupUsersData,
    ''' using the users and groups ID tables.
    ''' </summary>
    Private Function UpdateUserGroups() As Boolean
        Dim externalUserIDs As New Hashtable
        Dim groupExternalIDs As New Hashtable
        Dim dbConnection As DbConnection = Nothing
        Dim bResult As Boolean = False
        Dim lstMainBadges As New List(Of BaseData)
        Dim iTotalRecords As Integer = 1
        Dim iRecordsDownloaded As Integer = 0
        Try
            ' Follows the same pattern as UpdateBadges: the users and groups ID tables are read
            ' over one connection that is closed before paging starts, and a failure here is
            ' logged without stopping the paging.
            dbConnection = g_dbConn.CreateDbConnection("")
            dbConnection.Open()
            externalUserIDs = GetTableMappingsIntoHashTable("users", "external_id", False, dbConnection, Nothing)
            groupExternalIDs = GetTableMappingsIntoHashTable("groups", "external_id", False, dbConnection, Nothing)
        Catch ex As Exception
            RaiseLoggedEvent("Error on UpdateUserGroups " & ex.Message, LOG_TYPE.ERROR)
        Finally
            If dbConnection IsNot Nothing Then
                If dbConnection.State <> Data.ConnectionState.Closed Then
                    dbConnection.Close()
                    dbConnection.Dispose()
                End If
                dbConnection = Nothing
            End If
        End Try
        Try
            While iRecordsDownloaded < iTotalRecords
                Dim strFilterRequest As String = Nothing
                ' Group links come from the same /cardissue query as badges and follow the same
                ' active-only switch and page size. Links are therefore taken only from card
                ' issues that the badge pull would also see.
                If m_bPullOnlyActiveBadges Then
                    Dim filterRequest As New Evmeria.APACS.API.SimpleFilter With {.Start = iRecordsDownloaded, .Count = BADGES_PER_QUERY}
                    Dim filterExp1 As New Evmeria.APACS.API.TApExpression With {.Property = "Active", .Operation = "Eq", .Value = True}
                    Dim lstExpns As New List(Of Evmeria.APACS.API.TApExpression)
                    lstExpns.Add(filterExp1)
                    filterRequest.Expressions = lstExpns
                    strFilterRequest = JsonConvert.SerializeObject(filterRequest)
                Else
                    Dim objPagination As Evmeria.APACS.API.SimpleFilter = New Evmeria.APACS.API.SimpleFilter With {.Start = iRecordsDownloaded, .Count = BADGES_PER_QUERY}
                    strFilterRequest = JsonConvert.SerializeObject(objPagination)
                End If

                Dim jData As JObject = GetEvmeriaAPIData("/cardissue?filter=" & strFilterRequest)
                Dim lstGroupUsers As New List(Of BaseData)
                If jData IsNot Nothing Then
                    bResult = True
                    For Each jProperty As JProperty In jData.Children.ToList
                        jProperty.CreateReader()
                        Select Case jProperty.Name
                            Case "TotalCount"
                                iTotalRecords = NullToInteger(jProperty.Value.ToString, -1)
                            Case "Records"
                                Dim oProperties As Array = jProperty.Value.ToArray()
                                iRecordsDownloaded += oProperties.Length
                                If oProperties.Length > 0 Then
                                    For Each jRecord As JObject In jProperty.Values
                                        ' A card issue whose Owner has Id 7 and whose AccessLevels
                                        ' holds two entries yields two mapped records, one per
                                        ' access level. Issues without Owner, without an Owner Id,
                                        ' or with an empty AccessLevels array produce none.
                                        If jRecord IsNot Nothing Then
                                            '' Map groupuser
                                            For Each jRecordProperty As JProperty In jRecord.Children.ToList
                                                jRecordProperty.CreateReader()
                                                If jRecordProperty.Name = "AccessLevels" Then
                                                    Dim oAclProperties As Array = jRecordProperty.Value.ToArray()
                                                    If oAclProperties.Length > 0 Then
                                                        For Each jAclRecord As JObject In jRecordProperty.Values
                                                            If jAclRecord IsNot Nothing Then
                                                                If IsJsonContainsKey(jRecord, "Owner") Then
                                                                    Dim jOwnerRecord As JObject = jRecord.Item("Owner")
                                                                    If jOwnerRecord IsNot Nothing AndAlso IsJsonContainsKey(jOwnerRecord, "Id") Then
                                                                        ' The Owner Id token is converted to a String here,
                                                                        ' so MapGroupUsersData receives the same owner ID
                                                                        ' for every access level of the issue.
                                                                        Dim strExternalIDowner As String = jOwnerRecord.Item("Id")
                                                                        Dim objMapped As BaseData = MapGroupUsersData(jAclRecord, strExternalIDowner, externalUserIDs, groupExternalIDs)
                                                                        If objMapped IsNot Nothing Then
                                                                            lstGroupUsers.Add(objMapped)
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                        End Select
                    Next
                    If lstGroupUsers.Count > 0 Then
                        RaiseGroupsUsersUpdated(lstGroupUsers)
                    End If
                    ' Despite its name, lstMainBadges here gathers group-user links, and it is the
                    ' input to the groups_users removal check.
                    lstMainBadges.AddRange(lstGroupUsers)
                    lstGroupUsers.Clear()
                Else
                    bResult = False
                    Exit While
                End If
            End While
            If bResult Then
                ' Removals are computed under the "groups_users" table name from the links of all
                ' pages, and only when every page was fetched.
                Dim lstDeletedRecords As List(Of BaseData) = GetDeletedRecords("groups_users", lstMainBadges, True, Nothing)
                If lstDeletedRecords IsNot Nothing AndAlso lstDeletedRecords.Count > 0 Then
                    RaiseGroupsUsersRemoved(lstDeletedRecords)
                End If
            End If
        Catch ex As Exception
            bResult = False
            RaiseLoggedEvent("Failed to get User Groups " & ex.Message, LOG_TYPE.ERROR)
        Finally
            If dbConnection IsNot Nothing Then
                If dbConnection.State <> Data.ConnectionState.Closed Then
                    dbConnection.Close()
                    dbConnection.Dispose()
                End If
                dbConnection = Nothing
            End If
        End Try
        Return bResult
    End Function

End Class
