Imports System.Data.Common
Imports System.Drawing.Imaging
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports DataManagerBase
Imports DataManagerBase.modDataManagerEnums
Imports Newtonsoft.Json
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.DatabaseSync.cSynchronizeGeneric
Imports Ralvaria.Encryption.TripleDES
Imports Ralvaria.Forms.modImageProcessing
Imports Ralvaria.Models
Imports Ralvaria.DatabaseSync.modDataManagerClasses
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities.modGeneral
Imports Ralvaria.Utilities.TypeConvertor
Imports XPressBadge.VM

''' <summary>
''' Receives data manager events, writes their records into the local database, and queues local
''' changes and activities for the data managers to send back.
''' </summary>
Public Class cExternalDataManager
    Implements IExternalDataManager

    Public Event SettingsUpdatedFromDataManager(DMGuid As Guid, hSettings As Hashtable) Implements IExternalDataManager.SettingsUpdatedFromDataManager
    Public Event TableStateChanged(DMGuid As Guid, sName As String, sValue As String) Implements IExternalDataManager.TableStateChanged
    Public Event SyncStatusChange(DMGuid As Guid, st As SyncType, bRunning As Boolean, bUpdateDone As Boolean) Implements IExternalDataManager.SyncStatusChange
    Public Event LoggedEvent(DMGuid As Guid, sMsg As String, iLevel As LOG_TYPE) Implements IExternalDataManager.LoggedEvent
    Public Event ActivitiesCreated(lst As List(Of BaseData)) Implements IExternalDataManager.ActivitiesCreated
    Public Event RecordsAddedOrUpdated(lst As List(Of BaseData))
    Public Event RecordsRemoved(lst As List(Of BaseData))

    ''' <summary>
    ''' One wrapper per data manager, keyed by the dm_guid from its settings.
    ''' </summary>
    Private m_CurrentDataManagers As New Concurrent.ConcurrentDictionary(Of Guid, IndividualDataManagerWrapper)

    Private m_bWatchTables As Boolean = True
    Public Property WatchTables() As Boolean Implements IExternalDataManager.WatchTables
        Get
            Return m_bWatchTables
        End Get
        Set(value As Boolean)
            m_bWatchTables = value
        End Set
    End Property

    Private m_bNoSynchronousSyncs As Boolean = False
    Public Property NoSynchronousSyncs() As Boolean Implements IExternalDataManager.NoSynchronousSyncs
        Get
            Return m_bNoSynchronousSyncs
        End Get
        Set(value As Boolean)
            m_bNoSynchronousSyncs = value
        End Set
    End Property

    ''' <summary>
    ''' Each handler opens and closes its own connection through this object, unless one is passed
    ''' in.
    ''' </summary>
    Private m_dbConn As cDb = Nothing

    'Setting for if we are Creating Thumbnails
    Private m_ThumbnailSize As Integer = 0
    Private m_ThumbnailQuality As Integer = 0

    ''' <summary>
    ''' Nothing gives Guid.Empty. After Stop, an unrecognised sender type returns the default
    ''' Guid.Empty.
    ''' </summary>
    Private Function GetGuidForSender(sender As Object) As Guid
        If sender Is Nothing Then
            Return Guid.Empty
        ElseIf TypeOf (sender) Is cBaseDataManager Then
            Return CType(sender, cBaseDataManager).Guid
        ElseIf TypeOf (sender) Is IndividualDataManagerWrapper Then
            Return CType(sender, IndividualDataManagerWrapper).GUID
        Else
            Stop
        End If
    End Function

    Private Function GetPrefixForSender(sender As Object) As String
        If sender Is Nothing Then
            Return ""
        ElseIf TypeOf (sender) Is cBaseDataManager Then
            Return CType(sender, cBaseDataManager).GetExternalIDPrefix
        ElseIf TypeOf (sender) Is IndividualDataManagerWrapper Then
            Return CType(sender, IndividualDataManagerWrapper).Prefix
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Strips the prefix only when it is present. For example, with prefix AB_, "AB_123" gives
    ''' "123" and "123" stays "123".
    ''' </summary>
    Protected Function RemovePrefixForSender(sender As Object, sInput As String) As String

        Dim sPrefix As String = GetPrefixForSender(sender)

        If Not String.IsNullOrEmpty(sPrefix) AndAlso sInput.StartsWith(sPrefix) Then
            Return sInput.Substring(sPrefix.Length)
        Else
            Return sInput
        End If
    End Function


    Private Sub RaiseLoggedEventFromSender(sender As Object, sval As String, lvl As LOG_TYPE)
        RaiseLoggedEvent(GetGuidForSender(sender), sval, lvl)
    End Sub

    Public Sub RaiseLoggedEvent(DMGuid As Guid, sVal As String, lvl As LOG_TYPE) Implements IExternalDataManager.RaiseLoggedEvent
        RaiseEvent LoggedEvent(DMGuid, sVal, lvl)
    End Sub

    Private Sub RaiseRecordsAddedOrUpdated(sender As Object, lst As List(Of BaseData))
        RaiseEvent RecordsAddedOrUpdated(lst)
    End Sub

    Private Sub RaiseRecordsRemoved(sender As Object, lst As List(Of BaseData))
        RaiseEvent RecordsRemoved(lst)
    End Sub

    Private Sub TableStateChangedHandler(DMGuid As Guid, sName As String, sValue As String)
        RaiseEvent TableStateChanged(DMGuid, sName, sValue)
    End Sub

    Private Sub LoggedEventHandlers(DMGuid As Guid, sData As String, level As LOG_TYPE)
        RaiseLoggedEvent(DMGuid, sData, level)
    End Sub

    Private Sub ZonesRemovedHandler(sender As Object, lst As List(Of BaseData))
        ProcessGenericRemovals(sender, "zones", lst)
        RaiseLoggedEvent(GetGuidForSender(sender), "Zones Removed " & lst.Count, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub ZonesUpdatedHandler(sender As Object, lst As List(Of BaseData))
        Dim iTotalNumChanged As Integer = 0

        Dim conn As DbConnection = Nothing
        Dim sErr As String = ""

        'Our data manager don't support ZOUTS, so assume the provided data manager the ZIn setting
        Try
            conn = m_dbConn.CreateDbConnection(sErr)
            conn.Open()
            For Each zData As ZoneData In lst
                ' The prefix is applied in place before the lookup, so ProcessGenericUpdates
                ' receives already prefixed ids.
                zData.external_id = GetExternalIDWithPrefix(sender, NullToString(zData.external_id, ""))

                'Query to see if this zone exists, and what it currently sets for ZIn, and use that
                Dim drList = m_dbConn.GetDataRowsBySQL("SELECT zone_outside, is_muster_point, is_hazard_area from zones WHERE external_id='" & Replace(zData.external_id, "'", "''") & "'", conn, Nothing, sErr)
                ' Only a single exact match counts. New zones, and ids matching several rows, keep
                ' the source values.
                If drList IsNot Nothing AndAlso drList.Count = 1 Then
                    ' For a zone that already exists, an incoming True is replaced by the stored
                    ' value and an incoming False is kept. For example, source True with stored
                    ' False gives False. The same rule applies to the muster point and hazard
                    ' flags below.
                    If CType(zData.zone_outside, Integer) Then
                        'Also default to the same ZIN setting
                        If NullToBoolean(drList(0)("zone_outside"), False) Then
                            zData.zone_outside = True
                        Else
                            zData.zone_outside = False
                        End If
                    End If
                    If CType(zData.is_muster_point, Integer) Then
                        'Also default to the same ZIN setting
                        If NullToBoolean(drList(0)("is_muster_point"), False) Then
                            zData.is_muster_point = True
                        Else
                            zData.is_muster_point = False
                        End If
                    End If
                    If CType(zData.is_hazard_area, Integer) Then
                        'Also default to the same ZIN setting
                        If NullToBoolean(drList(0)("is_hazard_area"), False) Then
                            zData.is_hazard_area = True
                        Else
                            zData.is_hazard_area = False
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            RaiseLoggedEvent(GetGuidForSender(sender), "Error When Filling in Zone Fields " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        Finally
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try


        ProcessGenericUpdates(sender, "zones", lst, iTotalNumChanged)
        RaiseLoggedEvent(GetGuidForSender(sender), "Zones Updated " & iTotalNumChanged, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub UDFsRemovedHandler(sender As Object, lst As List(Of BaseData))
        ProcessGenericRemovals(sender, "udfs", lst)
        RaiseLoggedEvent(GetGuidForSender(sender), "UDFs Removed " & lst.Count, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub UDFsUpdatedHandler(sender As Object, lst As List(Of BaseData))
        Dim iTotalNumChanged As Integer = 0
        ProcessGenericUpdates(sender, "udfs", lst, iTotalNumChanged)
        RaiseLoggedEvent(GetGuidForSender(sender), "UDFs Updated " & iTotalNumChanged, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub BadgeTypesRemovedHandler(sender As Object, lst As List(Of BaseData))
        ProcessGenericRemovals(sender, "badge_types", lst)
        RaiseLoggedEvent(GetGuidForSender(sender), "Badge Types Removed " & lst.Count, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub BadgeTypesUpdatedHandler(sender As Object, lst As List(Of BaseData))
        Dim iTotalNumChanged As Integer = 0
        ProcessGenericUpdates(sender, "badge_types", lst, iTotalNumChanged)
        RaiseLoggedEvent(GetGuidForSender(sender), "Badge Types Updated " & iTotalNumChanged, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub BadgesRemovedHandler(sender As Object, lst As List(Of BaseData))
        ProcessGenericRemovals(sender, "badges", lst)
        RaiseLoggedEvent(GetGuidForSender(sender), "Badges Removed " & lst.Count, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub BadgesUpdatedHandler(sender As Object, lst As List(Of BaseData))
        Dim iTotalNumChanged As Integer = 0
        ProcessGenericUpdates(sender, "badges", lst, iTotalNumChanged)
        RaiseLoggedEvent(GetGuidForSender(sender), "Badges Updated " & iTotalNumChanged, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub UsersRemovedHandler(sender As Object, lst As List(Of BaseData))
        ProcessGenericRemovals(sender, "users", lst)
        RaiseLoggedEvent(GetGuidForSender(sender), "Users Removed " & lst.Count, LOG_TYPE.VERBOSE)
    End Sub


    ''' <summary>
    ''' This handler will look for all users with this "blank" user_profile and update it to the value from the settings, except if it already exists
    ''' with this user_profile, then it can different or blank.
    ''' </summary>
    ''' <param name="sender">The Sender Object</param>
    ''' <param name="lst">The List of Users being sent in from the data manager</param>
    Private Sub UserUpdatedHandler(sender As Object, m_iUserProfile As Integer, lst As List(Of BaseData), Optional lstIgnoreFields As List(Of String) = Nothing)

        Dim iTotalNumChanged As Integer = 0
        Dim sErr As String = ""
        Dim sPrefix As String = GetPrefixForSender(sender)
        Dim conn As DbConnection = Nothing

        ' With a default profile above zero, a user keeps a profile they already hold only when it
        ' differs from the default. Every other user that arrives without a profile gets the
        ' default.
        If m_iUserProfile > 0 Then
            Dim htIDtoProfileMap As New Hashtable

            Try
                'Build a map of all current users and their current profiles
                conn = m_dbConn.CreateDbConnection(sErr)
                conn.Open()

                Dim sQuery As String = ""
                If Not String.IsNullOrEmpty(sPrefix) Then
                    sQuery = " AND external_id LIKE '" & Replace(sPrefix, "'", "''") & "%'"
                End If

                ' Users already on the default profile are left out of the map, because falling
                ' back to the default gives them the same value anyway.
                Dim sUserQuery As String = "SELECT id,external_id,user_profile_id from users where user_profile_id IS NOT NULL AND user_profile_id > 0 AND user_profile_id<>@user_profile_id " & sQuery
                Dim uidList As DataTable = m_dbConn.GetDataTableBySQL(sUserQuery, New List(Of DbParameter)({m_dbConn.NewDbParameter("user_profile_id", DbType.Int32, m_iUserProfile)}), conn, Nothing, sErr)
                If uidList IsNot Nothing Then
                    For Each dr As DataRow In uidList.Rows
                        ' The map keys have no prefix, so they match the incoming ids, which are
                        ' stripped the same way below.
                        Dim sUserExternalNoPrefix = RemovePrefixForSender(sender, NullToString(dr("external_id"), ""))
                        htIDtoProfileMap(sUserExternalNoPrefix) = NullToInteger(dr("user_profile_id"), -1)
                    Next
                End If
            Finally
                If conn IsNot Nothing Then
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                    End If
                    conn.Dispose()
                    conn = Nothing
                End If
            End Try

            'Now, look for mappings for each user in the list from the external system to set the default incoming profile
            For Each ud As BaseData In lst
                If TypeOf (ud) Is UserData Then
                    Dim uData As UserData = CType(ud, UserData)

                    If Not String.IsNullOrEmpty(uData.external_id) Then
                        Dim sUserExternalNoPrefix = RemovePrefixForSender(sender, uData.external_id)
                        'If we have an existing profile map and the current entry needs an update then update mapping
                        'if the current entry has a profile then we will ignore our mapping
                        If htIDtoProfileMap.ContainsKey(sUserExternalNoPrefix) And uData.user_profile_id <= 0 Then
                            ' For example, with default 3: a stored user on profile 7 who arrives
                            ' with 0 keeps 7, a new user arriving with 0 gets 3, and a user
                            ' arriving with 5 keeps 5.
                            uData.user_profile_id = htIDtoProfileMap(sUserExternalNoPrefix)
                        ElseIf uData.user_profile_id <= 0 Then
                            uData.user_profile_id = m_iUserProfile
                        End If

                    End If

                End If
            Next
        Else
            'If there is NO default user profile, then DO NOT SYNC this field
            If lstIgnoreFields Is Nothing Then
                lstIgnoreFields = New List(Of String)
            End If
            ' A list passed in by the caller is changed in place, and user_profile_id is added to
            ' it. Without a default profile, stored profiles are never overwritten.
            lstIgnoreFields.Add("user_profile_id")
        End If

        'Sync all the user fields
        ProcessGenericUpdates(sender, "users", lst, iTotalNumChanged, lstIgnoreFields)
        RaiseLoggedEvent(GetGuidForSender(sender), "Users Updated (" & lst.Count & ") from Source. " & iTotalNumChanged & " Changed", LOG_TYPE.VERBOSE)

        'If there are users, then update their UDFs right here
        If lst.Count > 0 Then
            RaiseLoggedEvent(GetGuidForSender(sender), "Checking for UDF values to update", LOG_TYPE.VERBOSE)
            Dim lstUDFs As New List(Of BaseData)
            Dim htUDFsByID As New Hashtable

            ' The items in lst must be UserData. Their ids were set by the user sync above, which
            ' is why this pass runs after it.
            For Each u As UserData In lst
                If u.htCustomFields IsNot Nothing AndAlso u.htCustomFields.Count > 0 Then
                    For Each hm As DictionaryEntry In u.htCustomFields
                        ' Empty or Nothing UDF values are not sent. Their existing rows are then
                        ' picked up below as removed.
                        If hm.Value IsNot Nothing AndAlso Not String.IsNullOrEmpty(hm.Value) Then
                            Dim uUDFs As New UsersUDFsData
                            uUDFs.udf_id = hm.Key
                            uUDFs.user_id = u.id
                            ' For example, prefix P_, user id 42 and UDF id 7 give the external id
                            ' P_42_7.
                            uUDFs.external_id = sPrefix & uUDFs.user_id & "_" & uUDFs.udf_id
                            uUDFs.value = hm.Value
                            lstUDFs.Add(uUDFs)
                        End If
                    Next
                End If
            Next

            iTotalNumChanged = 0
            If lstUDFs.Count > 0 Then
                ProcessGenericUpdates(sender, "users_udfs", lstUDFs, iTotalNumChanged)
                RaiseLoggedEvent(GetGuidForSender(sender), "Users UDFs Updated (" & lstUDFs.Count & ") from Source. " & iTotalNumChanged & " Changed", LOG_TYPE.VERBOSE)
            End If

            'Now, look for any UDFs being removed
            Dim lstEmptyUDFs As New List(Of BaseData)
            Try
                Dim sErrUDF As String = ""
                conn = m_dbConn.CreateDbConnection(sErrUDF)
                conn.Open()

                'For this user look for any user_udfs not in our list and remove it (assuming that the data manager doesn't send in the "empty" udfs)

                Dim lst100 As New List(Of BaseData)
                ' Users are checked in groups of 100 to keep the parent IN list in
                ' GetChildDeletedRecords short. Each check compares against the full lstUDFs.
                For i = 0 To lst.Count - 1
                    lst100.Add(lst(i))
                    If lst100.Count >= 100 Then
                        Dim lstEmptyDeletedUDFs = GetChildDeletedRecords(sender, "users", "users_udfs", lst100, lstUDFs, "user_id", True)
                        If lstEmptyDeletedUDFs.Count > 0 Then
                            lstEmptyUDFs.AddRange(lstEmptyDeletedUDFs)
                            RaiseLoggedEvent(GetGuidForSender(sender), $"Found UDFs Removed for {i} users", LOG_TYPE.VERBOSE)
                        End If
                        lst100.Clear()
                    End If
                Next

                If lst100.Count > 0 Then
                    Dim lstEmptyUDFs1 = GetChildDeletedRecords(sender, "users", "users_udfs", lst100, lstUDFs, "user_id", True)
                    If lstEmptyUDFs1.Count > 0 Then
                        lstEmptyUDFs.AddRange(lstEmptyUDFs1)
                        RaiseLoggedEvent(GetGuidForSender(sender), $"Found Removed UDFs for {lst.Count} users", LOG_TYPE.VERBOSE)
                    End If
                    lst100.Clear()
                End If

            Catch ex As Exception
                RaiseLoggedEvent(GetGuidForSender(sender), "Failed to get UDFs to remove for all users", LOG_TYPE.ERROR)
            Finally
                If conn IsNot Nothing Then
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                    End If
                    conn.Dispose()
                    conn = Nothing
                End If
            End Try

            'Remove any empty UDFs
            If lstEmptyUDFs.Count > 0 Then
                ' The rows to remove carry only an external_id, which is all
                ' ProcessGenericRemovals uses.
                ProcessGenericRemovals(sender, "users_udfs", lstEmptyUDFs)
                RaiseLoggedEvent(GetGuidForSender(sender), "Users UDFs Removed " & lst.Count, LOG_TYPE.VERBOSE)
            End If
        End If

    End Sub

    Public Sub UsersLastZoneUpdatedHandler(sender As Object, lst As List(Of BaseData), bMoveInsideUsersOutsideIfNotInList As Boolean, iOutsideZoneID As Integer) Implements IExternalDataManager.UsersLastZoneUpdatedHandler

        Dim iTotalNumChanged As Integer = 0
        Dim lstAdds As New List(Of BaseData)
        Dim lstMapped As New List(Of BaseData)
        Dim sErr As String = ""

        Dim conn As DbConnection = Nothing
        Dim trans As DbTransaction = Nothing

        Dim bSuccess As Boolean = True
        Dim iTotalChanges As Integer = lst.Count

        Try

            Dim sErrConn As String = ""
            conn = m_dbConn.CreateDbConnection(sErrConn)
            conn.Open()
            ' Mapping and syncing share this one transaction, so the mapped rows and the
            ' user_occupancy writes are committed together.
            trans = conn.BeginTransaction

            'There may also be users in the users_last_zone api call that aren't in our user list due to the group filters.  We need to map these users to the outside zone since they had to go through some zone getting to this area.  If they have left this door (are coming in, but we don't have somewhere
            bSuccess = cBaseDataManager.MapUsersLastZoneHandling(lst, lstMapped, sErr, bMoveInsideUsersOutsideIfNotInList, iOutsideZoneID, conn, trans)
            If bSuccess Then
                'NOW Sync Everything
                Dim lstFieldsToIgnore As New List(Of String)
                lstFieldsToIgnore.Add("external_data")
                ' external_data is never compared or written for last zone rows. The caller's
                ' connection is passed in, so this call raises no event; changed rows come back in
                ' lstAdds.
                ProcessGenericUpdates(sender, "users_last_zone", lstMapped, iTotalNumChanged, lstFieldsToIgnore, conn, trans, lstAdds)
            End If
            If trans IsNot Nothing Then
                trans.Commit()
            End If
        Catch ex As Exception
            bSuccess = False
            sErr = ex.Message
        Finally
            If trans IsNot Nothing Then
                trans.Dispose()
            End If
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        ' Listeners hear of changes only when at least one row was added or changed. Mapping
        ' and database failures are logged instead.
        If bSuccess Then
            If lstAdds.Count > 0 Then
                'There might be multiple outside added for different muster sites, so we are sending the MAPPED not the non-adds (which are just going to be ignored)
                RaiseRecordsAddedOrUpdated(sender, lstMapped)
            End If
        Else
            RaiseLoggedEvent(GetGuidForSender(sender), "Error during Users Last Zone Mapping: " & sErr, LOG_TYPE.ERROR)
        End If

        RaiseLoggedEvent(GetGuidForSender(sender), "Users Last Zone  Updated (" & lst.Count & ") from Source. " & iTotalNumChanged & " Changed", LOG_TYPE.VERBOSE)

    End Sub

    Private Sub PicturesRemovedHandler(sender As Object, lst As List(Of BaseData))

        Dim conn As DbConnection = Nothing
        Dim trans As DbTransaction = Nothing

        Dim sErr As String = ""
        Dim sIDs As String = ""
        Try

            conn = m_dbConn.CreateDbConnection(sErr)
            conn.Open()
            trans = conn.BeginTransaction

            For Each b In lst
                Dim lstPictureDeleteParams As New List(Of DbParameter)
                Dim paramPictureDeleteExternalID As DbParameter = m_dbConn.NewDbParameter("external_id", DbType.String, Nothing)
                paramPictureDeleteExternalID.Value = GetExternalIDWithPrefix(sender, NullToString(b.external_id, ""))
                lstPictureDeleteParams.Add(paramPictureDeleteExternalID)
                sIDs = sIDs & b.external_id & ","

                ' Users are unlinked (picture_id -1) before their picture row is deleted, so no
                ' user points at a missing row. Both statements run in one transaction.
                m_dbConn.ExecuteNonQuery("update users set updated_at=NOW(), picture_id=-1 WHERE picture_id=(SELECT TOP 1 id from pictures where pictures.external_id=@external_id)", lstPictureDeleteParams, sErr, conn, trans)

                Dim lstPictureDeleteParams2 As New List(Of DbParameter)
                Dim paramPictureDeleteExternalID2 As DbParameter = m_dbConn.NewDbParameter("external_id", DbType.String, Nothing)
                paramPictureDeleteExternalID2.Value = GetExternalIDWithPrefix(sender, NullToString(b.external_id, ""))
                lstPictureDeleteParams2.Add(paramPictureDeleteExternalID2)
                ' Pictures are deleted outright, unlike ProcessGenericRemovals, which only sets
                ' deleted_at.
                m_dbConn.ExecuteNonQuery("DELETE FROM PICTURES WHERE external_id=@external_id", lstPictureDeleteParams2, sErr, conn, trans)

            Next
        Catch ex As Exception
        Finally
            If trans IsNot Nothing Then
                trans.Commit()
            End If
            If conn IsNot Nothing AndAlso conn.State = ConnectionState.Open Then
                conn.Close()
                conn.Dispose()
            End If
        End Try
        sIDs = sIDs.TrimEnd(",")
        ' The logged ids have no prefix, while the SQL matched prefixed ids.
        RaiseLoggedEvent(GetGuidForSender(sender), "Pictures Removed (" & lst.Count & ") IDS: (" & sIDs & ")", LOG_TYPE.VERBOSE)

        'Need to remove links here since the SQL queries are outside the update queue (they're done directly here), so we can't link this back to the outstanding updates
        RaiseRecordsRemoved(GetGuidForSender(sender), lst)

    End Sub

    Private Sub PicturesUpdatedHandler(sender As Object, lstAllPicturesFromSource As List(Of BaseData))
        'Now for the normal pictures update, we will query all pictures with PicSize > 0 that exist in our DB
        'Thse have external_ids in the format prefix_userid, so we can extract the user_id from the prefix_userid
        'if the picture id doesn't link from that user and picture, then we need to retrieve the external data from the users table (record in the database) user_id field
        'Then, we can query the server for that user
        'If none of this logic is done within the thread, then we can loop through the pictures and pull the user external id, then metholically query for th user one by one, then sync up the proper pictures
        'When the database changes, we could create in-memory hashtables of all the users and pictures for a datamanager and run all this logic

        'Set defaults for thumbnailing if it's enabled with default values
        Dim ImgCodecParams1080 As EncoderParameters = Nothing
        Dim ImgCodecInfo1080 As ImageCodecInfo = Nothing
        Dim ImgCodecParamsThumb As EncoderParameters = Nothing
        Dim ImgCodecInfoThumb As ImageCodecInfo = Nothing

        Dim lstGoodPictures As New List(Of BaseData)


        Dim sPrefix As String = GetPrefixForSender(sender)

        ' Incoming pictures are prefixed in place before anything else, so all the lookups below
        ' and the stored rows use prefixed ids.
        For Each p In lstAllPicturesFromSource
            p.external_id = GetExternalIDWithPrefix(sender, p.external_id)
        Next

        Dim sQuery As String = "SELECT pictures.id, pictures.external_id,pictures.external_data, pictures.picture_size, users.picture_id, users.id as users_user_id FROM pictures 
LEFT JOIN users on users.picture_id=pictures.id 
WHERE pictures.external_id IS NOT NULL AND pictures.picture_size IS NOT NULL and pictures.picture_size > 0 "

        If Not String.IsNullOrEmpty(sPrefix) Then
            sPrefix = sPrefix.TrimEnd("_")
            ' The prefix's trailing underscore is trimmed and then matched literally, so only
            ' pictures with this manager's prefix are compared.
            sQuery &= " AND pictures.external_id LIKE '" & Replace(sPrefix, "'", "''") & "\_%' ESCAPE '\'"
        End If

        Dim sErr As String = ""
        Dim drList As DataRowCollection = m_dbConn.GetDataRowsBySQL(sQuery, Nothing, Nothing, sErr)

        'The query is guaranteed to return a list of all pictures that have a valid size and must be verified against the database
        If sErr IsNot "" Then
            RaiseLoggedEvent(GetGuidForSender(sender), $"PicturesUpdatedHandhler Query Error: {NullToString(sErr, "")}", LOG_TYPE.DEBUG)
        End If

        'Next, Build a hashtable of the pictures returned by the query
        Dim htDBData As New Hashtable
        If drList IsNot Nothing Then
            For Each dr As DataRow In drList
                ' The LEFT JOIN gives one row per user linked to a picture. When ids repeat, the
                ' last row read is the one kept.
                If htDBData.ContainsKey(dr("external_id")) Then
                    RaiseLoggedEvent(GetGuidForSender(sender), $"User With Multiple Pictures:{NullToString(dr("external_id"), "")} ", LOG_TYPE.DEBUG)
                End If
                htDBData(dr("external_id")) = dr
            Next
        Else
            RaiseLoggedEvent(GetGuidForSender(sender), $"Failed to get pictures: {sErr}", LOG_TYPE.ERROR)
        End If

        'Next, we can go through EVERY picture from the source and see if the picture is present with the same picture_size
        For Each p As PictureData In lstAllPicturesFromSource
            If p.picture IsNot Nothing Then
                Try
                    Dim iXpeBadgeUserId As Integer = -1 'Assume we dont' hvae the picture for this user
                    Dim bWriteData As Boolean = True
                    If htDBData.ContainsKey(p.external_id) Then
                        'The user has the picture in the DB, so check if it's the same size
                        'If the picture is the same, don't sync it
                        Dim dr1 As DataRow = htDBData(p.external_id)
                        Dim sExternaDataSource = NullToString(dr1("external_data"), "")
                        Dim sExternaDataNew = ""
                        If Not String.IsNullOrEmpty(p.external_data) Then
                            sExternaDataNew = p.external_data
                        End If


                        Dim iDBSize As Integer = NullToInteger(dr1("picture_size"), -1)
                        Dim iDBpictureId As Integer = NullToInteger(dr1("picture_id"), -1)
                        iXpeBadgeUserId = NullToInteger(dr1("users_user_id"), -1)
                        ' A stored picture counts as unchanged when it has the same byte length
                        ' and the same external_data. Content is not compared, so a replacement of
                        ' the same length with unchanged external_data is not written.
                        If (p.picture.Length = iDBSize AndAlso sExternaDataNew = sExternaDataSource) OrElse (iDBpictureId <= 0 AndAlso iXpeBadgeUserId > 0) Then
                            bWriteData = False
                        End If

                    End If
                    If bWriteData Then
                        If p.user_id <= 0 Then
                            'Hack - emergency fix for pictures with IDs 0 if the id is missing
                            p.user_id = iXpeBadgeUserId
                        End If
                        p.thumbnail = ConvertPictureToThumbnail(p.picture, m_ThumbnailSize, m_ThumbnailQuality, False, ImgCodecParams1080, ImgCodecInfo1080)
                        p.tiny = ConvertPictureToThumbnail(p.picture, 50, 80, True, ImgCodecParamsThumb, ImgCodecInfoThumb)
                        p.thumbnails_created = True
                        p.picture_size = p.picture.Length
                        lstGoodPictures.Add(p)
                    End If
                Catch ex As Exception
                    ' Errors are caught per picture, so one image that fails to convert does not
                    ' stop the others.
                    RaiseLoggedEvent(GetGuidForSender(sender), $"Error Converting Or Adding Picture to List. User ID:{p.external_id} : {vbCrLf}{GetExceptionText(ex, 25)}", LOG_TYPE.VERBOSE)
                End Try
            End If
        Next

        Dim lstAdds As New List(Of BaseData)
        Dim iTotalNumChanged As Integer = 0

        If lstGoodPictures.Count > 0 Then
            Dim conn As DbConnection = Nothing
            Dim trans As DbTransaction = Nothing

            Try
                conn = m_dbConn.CreateDbConnection(sErr)
                conn.Open()
                trans = conn.BeginTransaction
                ' Thumbnail settings come from the constructor. The connection is passed in, so
                ' changed rows return through lstAdds and no event is raised inside the call.
                ProcessGenericUpdates(sender, "pictures", lstGoodPictures, iTotalNumChanged, Nothing, conn, trans, lstAdds)

                RaiseLoggedEvent(GetGuidForSender(sender), "Pictures Updated " & iTotalNumChanged, LOG_TYPE.VERBOSE)


                'XPE 4892
                'In this hotfix we are updating the users' pictures table after this. Currently we have an issue where this optimized query was removed from a previous patch
                'And this is perfect time to put it back in. Remove from previous patch in live


                'Let's try to optimize this database update a bit more by bactching the updates
                Dim lstSource = New List(Of BaseData)

                lstSource.AddRange(lstGoodPictures)

                Dim lst100 = New List(Of List(Of BaseData))

                Do While lstSource.Any
                    ' Users are relinked in groups of 200 picture ids per UPDATE.
                    lst100.Add(lstSource.Take(200).ToList)
                    lstSource = lstSource.Skip(200).ToList
                Loop

                'NOW, for any users with this picture_id update the users' picture ids
                For Each l In lst100
                    Dim sExternalList As String = ""
                    For Each pic In l
                        sExternalList = sExternalList & "'" & Replace(pic.external_id, "'", "''") & "',"
                    Next

                    sExternalList = sExternalList.TrimEnd(",")

                    ' Each user is linked to the picture whose external_id equals the user's own
                    ' external_id. Pictures are therefore expected to share their user's
                    ' external_id.
                    Dim sBulkUpdate = $"UPDATE users set updated_at=NOW(), picture_id = (SELECT id from pictures where pictures.external_id = users.external_id) WHERE users.external_id IN ({sExternalList})"
                    Dim iNumUpdated = m_dbConn.ExecuteNonQuery(sBulkUpdate, sErr, conn, trans)

                    If iNumUpdated >= 0 Then
                        RaiseLoggedEvent(GetGuidForSender(sender), $"Success Updating Pictures: {sBulkUpdate}", LOG_TYPE.DEBUG)
                    Else
                        RaiseLoggedEvent(GetGuidForSender(sender), $"Error Updating Pictures: {sBulkUpdate}{vbCrLf}{sErr}", LOG_TYPE.DEBUG)
                    End If
                Next

            Catch ex As Exception
                RaiseLoggedEvent(GetGuidForSender(sender), $"Error Updating Users with Picture ID: {GetExceptionText(ex, 25)}", LOG_TYPE.DEBUG)
                RaiseLoggedEvent(GetGuidForSender(sender), $"Error Updating Users with Picture ID: {ex.Message}", LOG_TYPE.ERROR)
            Finally
                If trans IsNot Nothing Then
                    trans.Commit()
                    trans.Dispose()
                    trans = Nothing
                End If
                If conn IsNot Nothing Then
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                    End If
                    conn.Dispose()
                    conn = Nothing
                End If
            End Try


        End If

        ' Listeners hear only about pictures that were actually added or changed.
        If iTotalNumChanged > 0 Then
            If lstAdds.Count > 0 Then
                RaiseRecordsAddedOrUpdated(sender, lstAdds)
            End If
        End If

    End Sub


#Region "Zoned Stuff"

    Private Sub ReadersRemovedHandler(sender As Object, lst As List(Of BaseData))
        ProcessGenericRemovals(sender, "readers", lst)
        RaiseLoggedEvent(GetGuidForSender(sender), "Readers Removed " & lst.Count, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub ReadersUpdatedHandler(sender As Object, lst As List(Of BaseData))
        'Readers have in_zone and out_zone ids
        'Build a map of ZONE IDs to Zone external Ids from the database
        Dim iTotalNumChanged As Integer = 0


        Dim conn As DbConnection = Nothing
        Dim sErr As String = ""

        'Our data manager don't support ZOUTS, so assume the provided data manager the ZIn setting
        Try
            conn = m_dbConn.CreateDbConnection(sErr)
            conn.Open()
            For Each rData As ReaderData In lst
                rData.external_id = GetExternalIDWithPrefix(sender, NullToString(rData.external_id, ""))
                Dim drList = m_dbConn.GetDataRowsBySQL("SELECT id,door_id FROM readers WHERE external_id IS NOT NULL AND external_id='" & Replace(rData.external_id, "'", "''") & "'", conn, Nothing, sErr)
                If drList IsNot Nothing AndAlso drList.Count > 0 Then
                    ' A door_id of -1 from the source means no door was given, so the stored door
                    ' is kept.
                    If rData.door_id = -1 Then
                        rData.door_id = NullToInteger(drList(0)("door_id"), -1)
                    End If
                End If
            Next
        Catch ex As Exception
            RaiseLoggedEvent(GetGuidForSender(sender), "Error When Filling in Reader Doors " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        Finally
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        'Readers can ONLY update the GUID, RFDIRDID and profile_id. if there are errors because the other side is bad, igore it.
        Dim lstFields As New List(Of String)
        lstFields.Add("guid")
        lstFields.Add("rfid_reader_id")
        lstFields.Add("profile_id")
        ProcessGenericUpdates(sender, "readers", lst, iTotalNumChanged, lstFields)
        RaiseLoggedEvent(GetGuidForSender(sender), "Readers Updated " & iTotalNumChanged, LOG_TYPE.VERBOSE)
    End Sub


#End Region

#Region "Companies"

    Private Sub CompaniesRemovedHandler(sender As Object, lst As List(Of BaseData))
        ProcessGenericRemovals(sender, "companies", lst)
        RaiseLoggedEvent(GetGuidForSender(sender), "Companies Removed " & lst.Count, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub CompaniesUpdatedHandler(sender As Object, lst As List(Of BaseData))
        Dim iTotalNumChanged As Integer = 0
        ProcessGenericUpdates(sender, "companies", lst, iTotalNumChanged)
        RaiseLoggedEvent(GetGuidForSender(sender), "Companies Updated " & iTotalNumChanged, LOG_TYPE.VERBOSE)
    End Sub

#End Region

#Region "Zoned Stuff"

    Private Sub WatchListsRemovedHandler(sender As Object, lst As List(Of BaseData))
        ProcessGenericRemovals(sender, "watch_lists", lst)
        RaiseLoggedEvent(GetGuidForSender(sender), "Watch Lists Removed " & lst.Count, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub WatchListsUpdatedHandler(sender As Object, lst As List(Of BaseData))
        Dim iTotalNumChanged As Integer = 0
        ProcessGenericUpdates(sender, "watch_lists", lst, iTotalNumChanged)
        RaiseLoggedEvent(GetGuidForSender(sender), "Watch Lists Updated " & iTotalNumChanged, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub DoorsRemovedHandler(sender As Object, lst As List(Of BaseData))
        ProcessGenericRemovals(sender, "doors", lst)
        RaiseLoggedEvent(GetGuidForSender(sender), "Doors Removed " & lst.Count, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub DoorsUpdatedHandler(sender As Object, lst As List(Of BaseData), lstIgnoreFields As List(Of String))
        Dim iTotalNumChanged As Integer = 0
        ProcessGenericUpdates(sender, "doors", lst, iTotalNumChanged, lstIgnoreFields)
        RaiseLoggedEvent(GetGuidForSender(sender), "Doors Updated " & iTotalNumChanged, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub GroupsRemovedHandler(sender As Object, lst As List(Of BaseData))
        ProcessGenericRemovals(sender, "groups", lst)
        RaiseLoggedEvent(GetGuidForSender(sender), "Groups Removed " & lst.Count, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub GroupsUpdatedHandler(sender As Object, lst As List(Of BaseData))
        Dim iTotalNumChanged As Integer = 0
        ProcessGenericUpdates(sender, "groups", lst, iTotalNumChanged)
        RaiseLoggedEvent(GetGuidForSender(sender), "Groups Updated " & iTotalNumChanged, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub GroupsReadersRemovedHandler(sender As Object, lst As List(Of BaseData))
        ProcessGenericRemovals(sender, "groups_readers", lst)
        RaiseLoggedEvent(GetGuidForSender(sender), "Groups_Readers Removed " & lst.Count, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub GroupsReadersUpdatedHandler(sender As Object, lst As List(Of BaseData))
        Dim iTotalNumChanged As Integer = 0
        ProcessGenericUpdates(sender, "groups_readers", lst, iTotalNumChanged)
        RaiseLoggedEvent(GetGuidForSender(sender), "Groups Reader Updated " & iTotalNumChanged, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub GroupsHolidaysRemovedHandler(sender As Object, lst As List(Of BaseData))
        ProcessGenericRemovals(sender, "groups_holidays", lst)
        RaiseLoggedEvent(GetGuidForSender(sender), "Groups Holidays Removed " & lst.Count, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub GroupsHolidaysUpdatedHandler(sender As Object, lst As List(Of BaseData))
        Dim iTotalNumChanged As Integer = 0
        ProcessGenericUpdates(sender, "groups_holidays", lst, iTotalNumChanged)
        RaiseLoggedEvent(GetGuidForSender(sender), "Groups Holidays Updated " & iTotalNumChanged, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub GroupsUsersRemovedHandler(sender As Object, lst As List(Of BaseData))
        ProcessGenericRemovals(sender, "groups_users", lst)
        RaiseLoggedEvent(GetGuidForSender(sender), "Groups Users Removed " & lst.Count, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub GroupsUsersUpdatedHandler(sender As Object, lst As List(Of BaseData))
        Dim iTotalNumChanged As Integer = 0
        ProcessGenericUpdates(sender, "groups_users", lst, iTotalNumChanged)
        RaiseLoggedEvent(GetGuidForSender(sender), "Groups Users Updated " & iTotalNumChanged, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub GroupsZonesRemovedHandler(sender As Object, lst As List(Of BaseData))
        ProcessGenericRemovals(sender, "groups_zones", lst)
        RaiseLoggedEvent(GetGuidForSender(sender), "Groups Zones Removed " & lst.Count, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub GroupsZonesUpdatedHandler(sender As Object, lst As List(Of BaseData))
        Dim iTotalNumChanged As Integer = 0
        ProcessGenericUpdates(sender, "groups_zones", lst, iTotalNumChanged)
        RaiseLoggedEvent(GetGuidForSender(sender), "Groups Zones Updated " & iTotalNumChanged, LOG_TYPE.VERBOSE)
    End Sub


    Private Sub TimezonesRemovedHandler(sender As Object, lst As List(Of BaseData))
        ProcessGenericRemovals(sender, "timezones", lst)
        RaiseLoggedEvent(GetGuidForSender(sender), "Timezones Removed " & lst.Count, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub TimezonesUpdatedHandler(sender As Object, lst As List(Of BaseData))
        Dim iTotalNumChanged As Integer = 0
        ProcessGenericUpdates(sender, "timezones", lst, iTotalNumChanged)
        RaiseLoggedEvent(GetGuidForSender(sender), "Timezones Updated " & iTotalNumChanged, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub TimezoneIntervalsRemovedHandler(sender As Object, lst As List(Of BaseData))
        ProcessGenericRemovals(sender, "timezone_intervals", lst)
        RaiseLoggedEvent(GetGuidForSender(sender), "Timezone Intervals Removed " & lst.Count, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub TimezoneIntervalsUpdatedHandler(sender As Object, lst As List(Of BaseData))
        Dim iTotalNumChanged As Integer = 0
        ProcessGenericUpdates(sender, "timezone_intervals", lst, iTotalNumChanged)
        RaiseLoggedEvent(GetGuidForSender(sender), "Timezone Intervals Updated " & iTotalNumChanged, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub HolidaysRemovedHandler(sender As Object, lst As List(Of BaseData))
        ProcessGenericRemovals(sender, "holidays", lst)
        RaiseLoggedEvent(GetGuidForSender(sender), "Holidays Removed " & lst.Count, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub HolidaysUpdatedHandler(sender As Object, lst As List(Of BaseData))
        Dim iTotalNumChanged As Integer = 0
        ProcessGenericUpdates(sender, "holidays", lst, iTotalNumChanged)
        RaiseLoggedEvent(GetGuidForSender(sender), "Holidays Updated " & iTotalNumChanged, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub UsersZonesRemovedHandler(sender As Object, lst As List(Of BaseData))
        ProcessGenericRemovals(sender, "users_zones", lst)
        RaiseLoggedEvent(GetGuidForSender(sender), "Users Zones Removed " & lst.Count, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub UsersZonesUpdatedHandler(sender As Object, lst As List(Of BaseData))
        Dim iTotalNumChanged As Integer = 0
        ProcessGenericUpdates(sender, "users_zones", lst, iTotalNumChanged)
        RaiseLoggedEvent(GetGuidForSender(sender), "Users Zones Updated " & iTotalNumChanged, LOG_TYPE.VERBOSE)
    End Sub

#End Region

#Region "Calendars"

#End Region

#Region "Fingerprints"

    Private Sub FingerprintsRemovedHandler(sender As Object, lst As List(Of BaseData))
        ProcessGenericRemovals(sender, "fingerprints", lst)
        RaiseLoggedEvent(GetGuidForSender(sender), "Fingerprints Removed " & lst.Count, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub FingerprintsUpdatedHandler(sender As Object, lst As List(Of BaseData))
        Dim iTotalNumChanged As Integer = 0
        ProcessGenericUpdates(sender, "fingerprints", lst, iTotalNumChanged, New List(Of String)({"raw_data"}))
        RaiseLoggedEvent(GetGuidForSender(sender), "Fingerprints Updated " & iTotalNumChanged, LOG_TYPE.VERBOSE)
    End Sub

#End Region

#Region "Vehicles"

    Private Sub VehiclesUpdatedHandler(sender As Object, lst As List(Of BaseData))
        Dim iTotalNumChanged As Integer = 0
        ProcessGenericUpdates(sender, "vehicles", lst, iTotalNumChanged)
        RaiseLoggedEvent(GetGuidForSender(sender), "Vehicles Updated " & iTotalNumChanged, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub VehiclesRemovedHandler(sender As Object, lst As List(Of BaseData))
        ProcessGenericRemovals(sender, "vehicles", lst)
        RaiseLoggedEvent(GetGuidForSender(sender), "Vehicles Removed " & lst.Count, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub VehicleTypesUpdatedHandler(sender As Object, lst As List(Of BaseData))
        Dim iTotalNumChanged As Integer = 0
        ProcessGenericUpdates(sender, "vehicle_types", lst, iTotalNumChanged)
        RaiseLoggedEvent(GetGuidForSender(sender), "Vehicle Types Updated " & iTotalNumChanged, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub VehicleTypesRemovedHandler(sender As Object, lst As List(Of BaseData))
        ProcessGenericRemovals(sender, "vehicle_types", lst)
        RaiseLoggedEvent(GetGuidForSender(sender), "Vehicle Types Removed " & lst.Count, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub UserVehicleTypesUpdatedHandler(sender As Object, lst As List(Of BaseData))
        Dim iTotalNumChanged As Integer = 0
        ProcessGenericUpdates(sender, "users_vehicle_types", lst, iTotalNumChanged)
        RaiseLoggedEvent(GetGuidForSender(sender), "User Vehicle Types Updated " & iTotalNumChanged, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub UserVehicleTypesRemovedHandler(sender As Object, lst As List(Of BaseData))
        ProcessGenericRemovals(sender, "users_vehicle_types", lst)
        RaiseLoggedEvent(GetGuidForSender(sender), "User Vehicle Types Removed " & lst.Count, LOG_TYPE.VERBOSE)
    End Sub

#End Region

#Region "Validation Messages"

    Private Sub ValidationMessagesRemovedHandler(sender As Object, lst As List(Of BaseData))
        ProcessGenericRemovals(sender, "validation_messages", lst)
        RaiseLoggedEvent(GetGuidForSender(sender), "Validation Messages Removed " & lst.Count, LOG_TYPE.VERBOSE)
    End Sub

    Private Sub ValidationMessagesUpdatedHandler(sender As Object, lst As List(Of BaseData))
        Dim iTotalNumChanged As Integer = 0
        ProcessGenericUpdates(sender, "validation_messages", lst, iTotalNumChanged)
        RaiseLoggedEvent(GetGuidForSender(sender), "Validation Messages Updated " & iTotalNumChanged, LOG_TYPE.VERBOSE)
    End Sub

#End Region

#Region "Activities"
    Private Sub ActivitiesReceivedHandler(sender As Object, lst As List(Of BaseData))
        If lst.Count Then
            'Log Any Muster Activities
            Dim sErr As String = ""
            Dim lstAdds As New List(Of BaseData)
            Dim conn As DbConnection = Nothing
            Dim trans As DbTransaction = Nothing
            Dim iNumBadgeActivitiesAdded As Integer = 0
            Dim iNumMusterActivitiesAdded As Integer = 0
            Dim lstUserLastZoneFromActivities As New List(Of BaseData)

            Try
                'Get the number of activities (this should mostly be done perfectly, but If there is an activity where the reader_id doesn't exist in this database (muster sites or otherwise, then don't add it
                'Step 1 look for valid muster sites
                Dim htMusterScannedUsers As New Hashtable
                Dim lstMusterSites As New List(Of Integer)

                ' The indexer throws KeyNotFoundException when the sender's guid has no wrapper.
                ' The Catch below then logs it and no activities are stored.
                Dim eMustersiteActivityLogging As MUSTER_SCANNED_USERS = m_CurrentDataManagers(GetGuidForSender(sender)).ConvertActToMuster

                ' NOBODY turns off converting badge scans into muster scans. This relies on NOBODY
                ' being the lowest value of MUSTER_SCANNED_USERS.
                If eMustersiteActivityLogging > MUSTER_SCANNED_USERS.NEVER Then
                    'Look at users in the activites
                    If eMustersiteActivityLogging = MUSTER_SCANNED_USERS.DURING_MUSTER_ONLY Then
                        'We only care about looking for users that were scanned in at the mustersite on the way out.
                        'So let's lookup the users that are currently scanned in at the muster site
                        Dim siteList As DataTable = GetDataTableBySQL("SELECT DISTINCT muster_site_id FROM muster_activities WHERE deleted_at IS NULL AND status IS NULL ",,, sErr)
                        ' Muster sites with an open muster activity (not deleted, no status) count
                        ' as active. Under ONLY_MUSTERED_USERS, scans convert only at readers of
                        ' these sites.
                        If siteList IsNot Nothing AndAlso siteList.Rows.Count > 0 Then
                            For Each dr As DataRow In siteList.Rows
                                lstMusterSites.Add(dr.Item("muster_site_id"))
                            Next
                        End If
                    End If

                    ' With ONLY_MUSTERED_USERS and no active site, no scan is converted and every
                    ' badge activity stays a plain badge activity.
                    If eMustersiteActivityLogging = MUSTER_SCANNED_USERS.ALWAYS Or
                        (eMustersiteActivityLogging = MUSTER_SCANNED_USERS.DURING_MUSTER_ONLY And lstMusterSites.Count > 0) Then
                        'Look at users in the activities currently (assume for demo if they are scanned near any muster scanner they are moving towards muster currently - we'll run with this right now
                        'First get the list of mustersites and the readers included (no need to log muster scans at the same reader im the same direction)
                        Dim lstNeededReaders = New List(Of Integer)

                        'Only get the list of activities from readers that have been logged
                        For Each b As ActivityData In lst
                            ' Every item in lst must be an ActivityData, or the loop variable cast
                            ' throws. Only readers from badge scans are looked up.
                            If TypeOf (b) Is BadgeActivityData AndAlso Not lstNeededReaders.Contains(b.reader_id) Then
                                lstNeededReaders.Add(b.reader_id)
                            End If
                        Next

                        If lstNeededReaders.Count > 0 Then
                            ' Reader ids are integers, so they are written straight into the IN
                            ' list without quoting.
                            Dim sQuery As String = "SELECT r.id, r.is_external_muster_reader, r.muster_to_zone,  
                    mr.id as muster_site_reader_id, mr.muster_site_id
                    FROM readers r 
                    LEFT JOIN muster_sites_readers mr ON r.id = mr.reader_id AND mr.deleted_at IS NULL
                    WHERE r.id IN("
                            For Each reader_id In lstNeededReaders
                                sQuery = sQuery & reader_id & ","
                            Next
                            sQuery = sQuery.TrimEnd(",")
                            sQuery &= ")"

                            Dim readerList As DataTable = GetDataTableBySQL(sQuery,,, sErr)
                            If readerList IsNot Nothing AndAlso readerList.Rows.Count > 0 Then
                                For Each dr As DataRow In readerList.Rows
                                    If NullToBoolean(dr.Item("is_external_muster_reader")) Then
                                        Dim iMusterSiteID As Integer = NullToInteger(dr.Item("muster_site_id"), -1)
                                        If lstMusterSites.Contains(iMusterSiteID) Or eMustersiteActivityLogging = MUSTER_SCANNED_USERS.ALWAYS Then
                                            ' The map goes from reader id to muster site id.
                                            ' Hashtable.Add throws on a repeated reader id, for
                                            ' example a reader joined to two muster sites. The
                                            ' Catch then logs the error and no activities are
                                            ' inserted.
                                            htMusterScannedUsers.Add(NullToInteger(dr.Item("id"), -1), NullToInteger(dr.Item("muster_site_id"), -1))
                                        End If
                                    End If
                                Next
                            End If
                        End If

                    End If
                End If

                'Divide up the lists into badgelist and Muster lists
                Dim lstMuster As New List(Of BaseData)

                ' The loop runs backwards so RemoveAt does not shift items that have not been
                ' visited yet. This changes the caller's list: muster scans and converted badge
                ' scans are taken out of lst.
                For i As Integer = lst.Count - 1 To 0 Step -1
                    Dim a As ActivityData = CType(lst(i), ActivityData)
                    If TypeOf (a) Is MusterActivityData Then
                        'Add to Muster Activity list and remove from Badge Activity List
                        lstMuster.Add(a)
                        ' Muster activities are moved out of lst, so they are not inserted again
                        ' as plain badge activities below.
                        lst.RemoveAt(i)
                    ElseIf TypeOf (a) Is BadgeActivityData AndAlso htMusterScannedUsers.ContainsKey(a.reader_id) Then
                        'We need to log the muster activity from this too
                        Dim b As MusterActivityData = New MusterActivityData
                        ' A converted scan copies every activity field and takes its muster site
                        ' from the reader it was scanned at.
                        b.badge_id = a.badge_id
                        b.badge_no = a.badge_no
                        b.door_id = a.door_id
                        b.door_name = a.door_name
                        b.entry_granted = a.entry_granted
                        b.external_data = a.external_data
                        b.external_id = a.external_id
                        b.full_text = a.full_text
                        b.muster_site_id = htMusterScannedUsers(a.reader_id) 'Pick up our muster site from the reader
                        b.muster_id = -1 'Allow the DB to map the muster id (based on the muster site id, and the tim stamp of the activity compared to the muster start/end times
                        b.notes = a.notes
                        b.reader_id = a.reader_id
                        b.reader_name = a.reader_name
                        b.timestamp = a.timestamp
                        b.user_id = a.user_id
                        b.user_name = a.user_name
                        b.zone_end_id = a.zone_end_id
                        b.zone_end_name = a.zone_end_name
                        b.zone_start_id = a.zone_start_id
                        b.zone_start_name = a.zone_start_name
                        lstMuster.Add(b)
                        lst.RemoveAt(i)
                    End If
                Next

                ' These fields are not compared or written for muster_activities rows.
                Dim lstMusterExclude As New List(Of String)
                lstMusterExclude.Add("full_text")
                lstMusterExclude.Add("notes")
                lstMusterExclude.Add("door_id")
                lstMusterExclude.Add("start_zone")
                lstMusterExclude.Add("end_zone")
                lstMusterExclude.Add("reader_name")
                lstMusterExclude.Add("badge_id")
                lstMusterExclude.Add("deleted_at")
                lstMusterExclude.Add("muster_id")

                ' Whatever remains in lst after the split is inserted afterwards as plain badge
                ' activities.
                If lstMuster.Count > 0 Then
                    ProcessGenericUpdates(sender, "muster_activities", lstMuster, iNumMusterActivitiesAdded, lstMusterExclude, conn, trans, lstAdds)
                    RaiseLoggedEvent(GetGuidForSender(sender), "Muster Activities Added " & iNumMusterActivitiesAdded, LOG_TYPE.VERBOSE)

                    'Muster scans give us the last zone of the user
                    For Each l In lstMuster
                        If TypeOf (l) Is MusterActivityData Then
                            lstUserLastZoneFromActivities.Add(New UserLastZoneData(l))
                        End If
                    Next
                    'Now, for ALL Muster Activities, insert all the muster activities into "muster_badge_activities"
                    Dim lstMusterBadgeActivities As New List(Of BaseData)
                    ' Every muster activity, whether received directly or converted, is also
                    ' stored as a badge_activities row. This keeps badge history complete.
                    For Each l In lstMuster
                        Dim lstBadgeActivity As New BadgeActivityData
                        With CType(l, MusterActivityData)
                            lstBadgeActivity.badge_id = .badge_id
                            lstBadgeActivity.badge_no = .badge_no
                            lstBadgeActivity.door_id = .door_id
                            lstBadgeActivity.door_name = .door_name
                            lstBadgeActivity.entry_granted = .entry_granted
                            lstBadgeActivity.external_data = .external_data
                            lstBadgeActivity.external_id = .external_id
                            lstBadgeActivity.full_text = .full_text
                            lstBadgeActivity.lstDependencies = .lstDependencies
                            lstBadgeActivity.notes = .notes
                            lstBadgeActivity.reader_id = .reader_id
                            lstBadgeActivity.reader_name = .reader_name
                            lstBadgeActivity.timestamp = .timestamp
                            lstBadgeActivity.user_id = .user_id
                            lstBadgeActivity.user_name = .user_name
                            lstBadgeActivity.zone_end_id = .zone_end_id
                            lstBadgeActivity.zone_end_name = .zone_end_name
                            lstBadgeActivity.zone_start_id = .zone_start_id
                            lstBadgeActivity.zone_start_name = .zone_start_name
                        End With
                        lstMusterBadgeActivities.Add(lstBadgeActivity)
                    Next

                    If lstMusterBadgeActivities.Count > 0 Then
                        Dim iNumMusterScannedBadgeActivitiesAdded As Integer = 0
                        ProcessGenericUpdates(sender, "badge_activities", lstMusterBadgeActivities, iNumMusterScannedBadgeActivitiesAdded, , conn, trans, lstAdds)
                        RaiseLoggedEvent(GetGuidForSender(sender), "Muster Badge Activities Added " & iNumMusterScannedBadgeActivitiesAdded, LOG_TYPE.VERBOSE)
                    End If


                End If

                'Insert any (non Muster) activities to the database here
                ProcessGenericUpdates(sender, "badge_activities", lst, iNumBadgeActivitiesAdded, , conn, trans, lstAdds)
                RaiseLoggedEvent(GetGuidForSender(sender), "Badge Activities Added " & iNumBadgeActivitiesAdded, LOG_TYPE.VERBOSE)

                'All Badge Activities give us the last zone of the user
                For Each l In lst
                    ' Only granted entries update a user's last zone, so a denied scan never moves
                    ' the user. The zone update runs with bMoveInsideUsersOutsideIfNotInList
                    ' False, so users not in these activities keep their zone. The data manager's
                    ' settings must contain default_outside_zone_id.
                    If TypeOf (l) Is MusterActivityData OrElse CType(l, ActivityData).entry_granted Then
                        lstUserLastZoneFromActivities.Add(New UserLastZoneData(l))
                    End If
                Next

                'Also, if there are achities with last zones, find the last activities and update the last zone of the user and door ID
                If lstUserLastZoneFromActivities.Count > 0 Then
                    'It gets put in the update queue table, triggers are eventually processed
                    'When the DB is processed, a new event will be fired and the database is looked at and backup up
                    'in the update queue table or written to the appropriate tables here immediately based on the last event.
                    UsersLastZoneUpdatedHandler(sender, lstUserLastZoneFromActivities, False, GetInternalDM(GetGuidForSender(sender)).GetSettings.Item("default_outside_zone_id"))
                End If

            Catch ex As Exception
                RaiseLoggedEvent(GetGuidForSender(sender), "Error in ActivitiesReceivedHandler: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
            Finally
                ' conn and trans are never assigned in this handler. Each ProcessGenericUpdates
                ' call therefore opens, commits and closes its own connection and sets them back
                ' to Nothing, so this block normally finds nothing to commit or roll back.
                If trans IsNot Nothing Then
                    If iNumBadgeActivitiesAdded > 0 Or iNumMusterActivitiesAdded > 0 Then
                        trans.Commit()
                    Else
                        trans.Rollback()
                    End If
                    trans.Dispose()
                    trans = Nothing
                End If
                If conn IsNot Nothing Then
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                    End If
                    conn.Dispose()
                    conn = Nothing
                End If
            End Try
        End If
    End Sub
#End Region

#Region "Add/Remove Handlers"

    Public Function GetInternalDM(DMGuid As Guid) As DataManagerBase.IDataManager Implements IExternalDataManager.GetInternalDM
        Return m_CurrentDataManagers(DMGuid).DataManager
    End Function

    Public Function GetConnectedStatus(DMGuid As Guid, ByRef sErr As String) As Boolean Implements IExternalDataManager.GetConnectedStatus
        If m_CurrentDataManagers IsNot Nothing Then
            Return m_CurrentDataManagers(DMGuid).DataManager.GetStatus(sErr)
        Else
            sErr = "Data Manager does not exist"
            Return False
        End If
    End Function

    Public Sub RunSync(DMGuid As Guid, st As Ralvaria.Models.modXPEModelDataTypes.SyncType) Implements IExternalDataManager.RunSync
        'If Guid.Empty, sync all datamanagers, else was pass in the specifc data manager
        If DMGuid = Guid.Empty Then
            For Each kvp As KeyValuePair(Of Guid, IndividualDataManagerWrapper) In m_CurrentDataManagers
                If kvp.Value.Enabled Then
                    kvp.Value.RunSync(st)
                End If
            Next
        Else
            ' A specific guid runs even when that manager is disabled. An unknown guid throws
            ' KeyNotFoundException.
            m_CurrentDataManagers(DMGuid).RunSync(st)
        End If
    End Sub

    ''' <summary>
    ''' With Guid.Empty the result is that of the last enabled manager only, and False when none is
    ''' enabled.
    ''' </summary>
    Public Function RunSyncNow(DMGuid As Guid, st As Ralvaria.Models.modXPEModelDataTypes.SyncType) As Boolean
        Dim bSuccess As Boolean = False
        If DMGuid = Guid.Empty Then
            For Each kvp As KeyValuePair(Of Guid, IndividualDataManagerWrapper) In m_CurrentDataManagers
                If kvp.Value.Enabled Then
                    bSuccess = kvp.Value.RunSyncNow(st)
                End If
            Next
        Else
            bSuccess = m_CurrentDataManagers(DMGuid).RunSyncNow(st)
        End If
        Return bSuccess
    End Function

    Public Sub SendActivitySync() Implements IExternalDataManager.SendActivitySync
        For Each kvp2 As KeyValuePair(Of Guid, IndividualDataManagerWrapper) In m_CurrentDataManagers
            Dim DMWrapper As IndividualDataManagerWrapper = kvp2.Value
            If DMWrapper.DataManager IsNot Nothing Then
                Dim MySettings As Hashtable = DMWrapper.DataManager.GetSettings()
                Dim bAddActivities As Boolean = False
                ' Without sync_xpe_activities in its settings, a manager never gets an activity
                ' sync from here.
                If MySettings.ContainsKey("sync_xpe_activities") Then
                    bAddActivities = CBool(MySettings.Item("sync_xpe_activities"))
                End If
                If kvp2.Value.Enabled Then
                    If bAddActivities Then
                        kvp2.Value.RunSync(SyncType.DMActivitySync)
                    End If
                End If
            End If
        Next
    End Sub

    Public Sub LocalUserCreated(iUserID As Integer) Implements IExternalDataManager.LocalUserCreated
        For Each kvp As KeyValuePair(Of Guid, IndividualDataManagerWrapper) In m_CurrentDataManagers
            If kvp.Value.Enabled Then
                kvp.Value.DataManager.LocalUserCreated(iUserID)
            End If
        Next

    End Sub

    Private Sub RaiseSyncStatusChange(DMGuid As Guid, st As SyncType, bRunning As Boolean, bUpdateDone As Boolean)
        RaiseEvent SyncStatusChange(DMGuid, st, bRunning, bUpdateDone) 'Let the Dm and service know if an update was performed vs. no update was performed (used for "ALARMS, alerts, and Muster system syncing)
    End Sub

    ''' <summary>
    ''' htSettings must hold a Guid under dm_guid. A wrapper with the same guid is replaced in the
    ''' dictionary.
    ''' </summary>
    Private Sub AddIndividualDataManagerWrapper(htSettings As Hashtable)
        Dim hm As New IndividualDataManagerWrapper(htSettings, m_dbConn)
        Dim guid As Guid = CType(htSettings.Item("dm_guid"), Guid)
        'Listen for events
        AddEventHandlers(hm.DataManager)
        AddHandler hm.LoggedEvent, AddressOf RaiseLoggedEventFromSender
        AddHandler hm.SyncStatusChange, AddressOf RaiseSyncStatusChange
        hm.SetSettings(htSettings, m_dbConn)
        m_CurrentDataManagers(guid) = hm
    End Sub

    ''' <summary>
    ''' Throws when no settings list is given. Thumbnail size and quality are kept for picture
    ''' syncs.
    ''' </summary>
    Public Sub New(dbConn As cDb, lstAllDMSettings As List(Of Hashtable), wld As WriteLogDelegate, iThumbnailSize As Integer, iThumbnailQuality As Integer)
        If lstAllDMSettings Is Nothing Then
            Throw New NullReferenceException("DM Settings are required")
        End If
        m_dbConn = dbConn
        'Set the thumbnail sizes that will be used if the user chooses to have thumbnailing as on in thiis data manager. - otherwise it's ignored
        m_ThumbnailSize = iThumbnailSize
        m_ThumbnailQuality = iThumbnailQuality

        For Each ht In lstAllDMSettings
            AddIndividualDataManagerWrapper(ht)
        Next
    End Sub

    Public Function Start(ByRef sErr As String) As Boolean Implements IExternalDataManager.Start
        DataManagerThreadStart()
        Return True
    End Function

    Public Sub Dispose() Implements IExternalDataManager.Dispose
        Try
            RaiseLoggedEvent(GetGuidForSender(Nothing), "Closing Data Manager", LOG_TYPE.VERBOSE)
        Catch ex As Exception

        End Try
        Try
            DataManagerThreadStop()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub DataManagerThreadStop()
        For Each manager As KeyValuePair(Of Guid, IndividualDataManagerWrapper) In m_CurrentDataManagers
            manager.Value.StopRunning()
        Next
    End Sub

    Private Sub DataManagerThreadStart()
        For Each manager As KeyValuePair(Of Guid, IndividualDataManagerWrapper) In m_CurrentDataManagers
            If manager.Value.Enabled Then
                manager.Value.StartRunning()
            End If
        Next
    End Sub

    Private Sub AddEventHandlers(ByVal mDMInstance As IDataManager)
        If mDMInstance IsNot Nothing Then
            AddHandler mDMInstance.RecordsAddedOrUpdated, AddressOf RaiseRecordsAddedOrUpdated
            AddHandler mDMInstance.TableStateChanged, AddressOf TableStateChangedHandler
            AddHandler mDMInstance.ZonesRemoved, AddressOf ZonesRemovedHandler
            AddHandler mDMInstance.ZonesUpdated, AddressOf ZonesUpdatedHandler
            AddHandler mDMInstance.UDFsRemoved, AddressOf UDFsRemovedHandler
            AddHandler mDMInstance.UDFsUpdated, AddressOf UDFsUpdatedHandler
            AddHandler mDMInstance.BadgeTypesRemoved, AddressOf BadgeTypesRemovedHandler
            AddHandler mDMInstance.BadgeTypesUpdated, AddressOf BadgeTypesUpdatedHandler
            AddHandler mDMInstance.BadgesRemoved, AddressOf BadgesRemovedHandler
            AddHandler mDMInstance.BadgesUpdated, AddressOf BadgesUpdatedHandler
            AddHandler mDMInstance.UsersRemoved, AddressOf UsersRemovedHandler
            AddHandler mDMInstance.UsersUpdated, AddressOf UserUpdatedHandler
            AddHandler mDMInstance.ReadersRemoved, AddressOf ReadersRemovedHandler
            AddHandler mDMInstance.ReadersUpdated, AddressOf ReadersUpdatedHandler
            AddHandler mDMInstance.CompaniesRemoved, AddressOf CompaniesRemovedHandler
            AddHandler mDMInstance.CompaniesUpdated, AddressOf CompaniesUpdatedHandler
            AddHandler mDMInstance.WatchListsRemoved, AddressOf WatchListsRemovedHandler
            AddHandler mDMInstance.WatchListsUpdated, AddressOf WatchListsUpdatedHandler
            AddHandler mDMInstance.DoorsRemoved, AddressOf DoorsRemovedHandler
            AddHandler mDMInstance.DoorsUpdated, AddressOf DoorsUpdatedHandler
            AddHandler mDMInstance.GroupsRemoved, AddressOf GroupsRemovedHandler
            AddHandler mDMInstance.GroupsUpdated, AddressOf GroupsUpdatedHandler
            AddHandler mDMInstance.GroupsReadersRemoved, AddressOf GroupsReadersRemovedHandler
            AddHandler mDMInstance.GroupsReadersUpdated, AddressOf GroupsReadersUpdatedHandler
            AddHandler mDMInstance.GroupsHolidaysRemoved, AddressOf GroupsHolidaysRemovedHandler
            AddHandler mDMInstance.GroupsHolidaysUpdated, AddressOf GroupsHolidaysUpdatedHandler
            AddHandler mDMInstance.GroupsUsersRemoved, AddressOf GroupsUsersRemovedHandler
            AddHandler mDMInstance.GroupsUsersUpdated, AddressOf GroupsUsersUpdatedHandler
            AddHandler mDMInstance.GroupsZonesRemoved, AddressOf GroupsZonesRemovedHandler
            AddHandler mDMInstance.GroupsZonesUpdated, AddressOf GroupsZonesUpdatedHandler
            AddHandler mDMInstance.PicturesRemoved, AddressOf PicturesRemovedHandler
            AddHandler mDMInstance.PicturesUpdated, AddressOf PicturesUpdatedHandler
            AddHandler mDMInstance.ActivitiesAdded, AddressOf ActivitiesReceivedHandler
            AddHandler mDMInstance.UsersLastZoneUpdated, AddressOf UsersLastZoneUpdatedHandler
            AddHandler mDMInstance.LoggedEvent, AddressOf LoggedEventHandlers

            AddHandler mDMInstance.TimezonesRemoved, AddressOf TimezonesRemovedHandler
            AddHandler mDMInstance.TimezonesUpdated, AddressOf TimezonesUpdatedHandler
            AddHandler mDMInstance.TimezoneIntervalsRemoved, AddressOf TimezoneIntervalsRemovedHandler
            AddHandler mDMInstance.TimezoneIntervalsUpdated, AddressOf TimezoneIntervalsUpdatedHandler
            AddHandler mDMInstance.HolidaysRemoved, AddressOf HolidaysRemovedHandler
            AddHandler mDMInstance.HolidaysUpdated, AddressOf HolidaysUpdatedHandler
            AddHandler mDMInstance.UsersZonesRemoved, AddressOf UsersZonesRemovedHandler
            AddHandler mDMInstance.UsersZonesUpdated, AddressOf UsersZonesUpdatedHandler

            AddHandler mDMInstance.FingerprintsRemoved, AddressOf FingerprintsRemovedHandler
            AddHandler mDMInstance.FingerprintsUpdated, AddressOf FingerprintsUpdatedHandler

            AddHandler mDMInstance.VehiclesRemoved, AddressOf VehiclesRemovedHandler
            AddHandler mDMInstance.VehiclesUpdated, AddressOf VehiclesUpdatedHandler
            AddHandler mDMInstance.VehicleTypesRemoved, AddressOf VehicleTypesRemovedHandler
            AddHandler mDMInstance.VehicleTypesUpdated, AddressOf VehicleTypesUpdatedHandler

            AddHandler mDMInstance.UserVehicleTypesRemoved, AddressOf UserVehicleTypesRemovedHandler
            AddHandler mDMInstance.UserVehicleTypesUpdated, AddressOf UserVehicleTypesUpdatedHandler

            AddHandler mDMInstance.ValidationMessagesRemoved, AddressOf ValidationMessagesRemovedHandler
            AddHandler mDMInstance.ValidationMessagesUpdated, AddressOf ValidationMessagesUpdatedHandler

        End If
    End Sub

    ''' <summary>
    ''' The running manager is always stopped first. When enabled, a new data manager is created,
    ''' and handlers are attached before it starts, so events raised on start reach this class.
    ''' </summary>
    Public Sub UpdateSingleDataManagerSetting(htSettings As Hashtable)
        For Each kvp As Guid In m_CurrentDataManagers.Keys
            If kvp = CType(htSettings("dm_guid"), Guid) Then
                m_CurrentDataManagers(kvp).StopRunning()
                If CBool(htSettings("enable_data_manager")) Then
                    'If Enabled, create a new data manager and run it
                    m_CurrentDataManagers(kvp).CreateDataManager()
                    AddEventHandlers(m_CurrentDataManagers(kvp).DataManager)
                    m_CurrentDataManagers(kvp).SetSettings(htSettings, m_dbConn)
                    m_CurrentDataManagers(kvp).StartRunning()

                Else
                    'If disabled, set the settings, but don't RUN it
                    m_CurrentDataManagers(kvp).SetSettings(htSettings, m_dbConn)
                    ' A disabled manager stays stopped but keeps its new settings.
                    RaiseLoggedEvent(kvp, "DataManager is Disabled", LOG_TYPE.VERBOSE)
                End If
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Wrappers whose guid is missing from the incoming list are stopped and removed. Wrappers that
    ''' are still listed keep running and only receive the new settings. Guids not yet present get
    ''' new wrappers.
    ''' </summary>
    Public WriteOnly Property SettingsList As List(Of Hashtable) Implements IExternalDataManager.SettingsList
        Set(m_inboundSettings As List(Of Hashtable))
            'This data is coming from the UI and the current list may differ from the current datamanagers
            'We need to deserialize the UI list, and compare them to the current data manager models.
            'Then add things that are missing - simple
            'then remove only the datamanagers that DONT EXIST in the list. LEt the UI Add/Remove/MODIFY the data managers.

            'Let's compare the current data mangers to the list
            Dim lstToRemove As New List(Of Guid)
            For Each curGuid In m_CurrentDataManagers.Keys
                Dim bWasFound As Boolean = False
                For Each inboundSetting In m_inboundSettings
                    If inboundSetting.ContainsKey("dm_guid") AndAlso CType(inboundSetting("dm_guid"), Guid) = CType(m_CurrentDataManagers(curGuid).GUID, Guid) Then
                        bWasFound = True
                    End If
                Next
                'if the DM wasn't found in the new list, remove it  (if it is in the new list, we'll update the existing with the same Guid - no need to remove then re-create the DM
                If Not bWasFound Then
                    lstToRemove.Add(curGuid)
                End If
            Next

            'Now, we can shutdown any data managers that we neeed to remove
            For Each kvp As Guid In lstToRemove
                Dim htWrapper As IndividualDataManagerWrapper = Nothing
                ' Removal happens after the key scan, so the dictionary is not changed while its
                ' keys are being read.
                If m_CurrentDataManagers.TryRemove(kvp, htWrapper) Then
                    htWrapper.StopRunning()
                End If
            Next

            'Now, loop through the list and add any new datamanngers and update the ones we already have
            For Each inboundSetting In m_inboundSettings
                ' This stays True when no current wrapper has the guid, which leads to a new
                ' wrapper being added below.
                Dim bWasFound As Boolean = True
                For Each curGuid In m_CurrentDataManagers.Keys
                    If CType(inboundSetting("dm_guid"), Guid) = curGuid Then
                        m_CurrentDataManagers(curGuid).SetSettings(inboundSetting, m_dbConn)
                        bWasFound = False
                        Exit For
                    End If
                Next
                If bWasFound Then
                    AddIndividualDataManagerWrapper(inboundSetting)
                End If
            Next


        End Set
    End Property
#End Region

#Region "Helper Methods"

    ''' <summary>
    ''' Lists only public fields, one name and value per line.
    ''' </summary>
    Private Function BuildDebugStringFromObject(u As Object) As String
        Dim sb As New StringBuilder()
        'Serialize to the debug window for now
        For Each fld As FieldInfo In u.GetType().GetFields()
            sb.AppendLine(fld.Name & " : " & fld.GetValue(u))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Removal is a soft delete: deleted_at and updated_at are set. The external ids are matched
    ''' exactly as given, with no prefix added here.
    ''' </summary>
    Private Sub ProcessGenericRemovals(sender As Object, sTable As String, lstIn As List(Of BaseData))
        If lstIn IsNot Nothing AndAlso lstIn.Count > 0 Then
            Dim iCount As Integer = lstIn.Count
            Dim conn As DbConnection = Nothing
            Dim trans As DbTransaction = Nothing
            Dim bSuccess As Boolean = False
            Dim lstDeletes As New List(Of BaseData)
            Dim iTotalDeleted As Integer = 0

            Try


                Dim sErr As String = ""
                conn = m_dbConn.CreateDbConnection(sErr)
                conn.Open()
                trans = conn.BeginTransaction

                Dim lst100 = New List(Of List(Of BaseData))

                ' Ids go in groups of 100 per UPDATE, and all groups share one transaction. Any
                ' exception rolls back every group.
                Do While lstIn.Any
                    lst100.Add(lstIn.Take(100).ToList)
                    lstIn = lstIn.Skip(100).ToList
                Loop

                For Each l In lst100
                    Dim iNum As Integer = 0
                    Dim sIDs As String = ""
                    For Each b In l
                        sIDs = sIDs & "'" & Replace(b.external_id, "'", "''") & "',"
                    Next

                    sIDs = sIDs.TrimEnd(",")

                    Dim sQuery As String = "UPDATE " & sTable & " SET deleted_at = NOW(), updated_at=NOW() WHERE external_ID IN (" & sIDs & ")"

                    sErr = ""
                    iNum = m_dbConn.ExecuteNonQuery(sQuery, sErr, conn, trans)
                    ' A whole group is reported as removed when any of its rows matched. For
                    ' example, a group of 100 with 3 matches reports all 100.
                    If iNum > 0 Then
                        iTotalDeleted += iNum
                        lstDeletes.AddRange(l)
                    End If
                    RaiseLoggedEvent(GetGuidForSender(sender), sTable & " Removed " & iTotalDeleted & "/" & iCount, LOG_TYPE.VERBOSE)
                Next
                bSuccess = True
            Catch ex As Exception
                bSuccess = False
                RaiseLoggedEvent(GetGuidForSender(sender), "Error ProcessGenericRemovals " & sTable & " Msg: " & ex.Message, LOG_TYPE.ERROR)
            Finally
                If trans IsNot Nothing Then
                    If bSuccess Then
                        trans.Commit()
                    Else
                        trans.Rollback()
                    End If
                    trans.Dispose()
                    trans = Nothing
                End If
                If conn IsNot Nothing Then
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                    End If
                    conn.Dispose()
                    conn = Nothing
                End If
            End Try

            If lstDeletes.Count > 0 Then
                RaiseRecordsRemoved(sender, lstDeletes)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the prefix unless it is already there, so applying it twice is harmless. For example,
    ''' "123" gives "AB_123" and "AB_123" stays the same. sExternal must not be Nothing when the
    ''' sender has a prefix.
    ''' </summary>
    Private Function GetExternalIDWithPrefix(sender As Object, sExternal As String) As String
        Dim sPrefix As String = GetPrefixForSender(sender)
        If String.IsNullOrEmpty(sPrefix) OrElse sExternal.StartsWith(sPrefix) Then
            Return sExternal
        Else
            Return sPrefix & sExternal
        End If
    End Function

    ''' <summary>
    ''' Shared upsert path for every synced table. Records are matched to rows by external_id, and
    ''' only new or changed records are written. All records must be the same type as the first one,
    ''' because the field list and the type used for the database copies both come from
    ''' lstFromDM(0).
    ''' </summary>
    Private Sub ProcessGenericUpdates(sender As Object, sTable As String, lstFromDM As List(Of BaseData), ByRef iTotalNumChanged As Integer,
                                      Optional ByVal lstIgnoreFields As List(Of String) = Nothing,
                                      Optional ByRef conn As DbConnection = Nothing,
                                      Optional ByRef trans As DbTransaction = Nothing, Optional ByRef lstByRefOut As List(Of BaseData) = Nothing)
        Dim sErr As String = ""
        Dim bSuccess As Boolean = False

        If lstFromDM.Count Then
            'Let's assume all BaseDATA have the same properties, and build the initial fields from the first record
            Dim lstFields As List(Of FieldInfo) = BuildFieldInfoFromObject(lstFromDM(0).GetType)


            ' deleted_at is excluded automatically only when the caller passes no ignore list. A
            ' caller that passes its own list for these tables must add deleted_at itself.
            If lstIgnoreFields Is Nothing AndAlso (sTable = "badge_activities" Or sTable = "pictures" Or sTable = "muster_activities") Then
                'Don't forget to exclued the deleted field from our comparison
                lstIgnoreFields = New List(Of String)
                lstIgnoreFields.Add("deleted_at")
            End If


            'Get a list of fields that will sync
            Dim bTransSuccess As Boolean = True
            Dim bIsLastZone As Boolean = False
            ' users_last_zone records are written to the user_occupancy table. bIsLastZone also
            ' changes which fields sync and how SynchronizeGeneric is called.
            If sTable = "users_last_zone" Then
                sTable = "user_occupancy"
                bIsLastZone = True
            End If


            'We want to return an updated object of new field changes for the user (we need to keep track of the id and external ID for each)
            'also future calls to SQL don't need the + signs used for concatenation (the vb concatenation is on this method call.
            'we will make a local copy here to avoid byref confiusion of break from the calling methods I have seen.

            Dim lstFromDMLocal As New List(Of BaseData)
            lstFromDMLocal.AddRange(lstFromDM)
            Dim [cType] = lstFromDMLocal(0).GetType

            Dim htDBData As New Hashtable

            'Instead of Getting Each record one by one, we will download bunches, say 200 at a time
            Dim lst200 As New List(Of List(Of BaseData))
            ' Existing rows are fetched in groups of 200 external ids per query. For example, 450
            ' records give queries of 200, 200 and 50.
            Do While lstFromDMLocal.Any
                lst200.Add(lstFromDMLocal.Take(200).ToList)
                lstFromDMLocal = lstFromDMLocal.Skip(200).ToList
            Loop

            For Each l As List(Of BaseData) In lst200

                'Get all the users from this list in one query
                Dim sXpsEntryUsers = ""
                For Each user In l
                    sXpsEntryUsers = sXpsEntryUsers & "'" & Replace(GetExternalIDWithPrefix(sender, NullToString(user.external_id, "")), "'", "''") & "',"
                Next
                sXpsEntryUsers = sXpsEntryUsers.TrimEnd(",")
                ' Incoming external ids are looked up as they are stored (with this data manager's prefix). When the
                ' first query returns Nothing the whole method returns without writing anything.
                Dim drXpressEntryList = GetDataRowsBySQL("SELECT * FROM " & sTable & " WHERE external_id IN (" & sXpsEntryUsers & ")",,, sErr)
                'This returns a list of data rows of the list of users and their current value in the data
                'We need to compare this with the value send from the DM.  What is returned will be updated to the DB.
                If drXpressEntryList Is Nothing Then
                    RaiseLoggedEvent(GetGuidForSender(sender), "Error Retrieving XPressEntry Data for Sync Comparison: " & sTable & vbCrLf & sErr, LOG_TYPE.ERROR)
                    Return
                End If

                For Each dr As DataRow In drXpressEntryList
                    'We need to get an existing object from the list of users, fill it from the Data Row, the copy its properties into the other data object.
                    'We DON'T want to keep the external ID or mapped user IDs and any children.
                    Dim uData As BaseData = CType(Activator.CreateInstance([cType]), BaseData)
                    uData.Fill(dr)
                    htDBData(dr("external_id")) = uData
                Next
            Next

            'Mark as deleted anything in the in memory list (that does not exist)
            For Each l As List(Of BaseData) In lst200
                For Each l1 As BaseData In l
                    ' lstFromDMLocal was emptied by the batching loop above, so it is refilled
                    ' here with only the records to write. Those are the ones with no external_id
                    ' or none found in the database, plus existing ones that differ from their
                    ' stored copy.
                    Dim sStoredID As String = If(l1.external_id Is Nothing, Nothing, GetExternalIDWithPrefix(sender, l1.external_id))
                    If sStoredID Is Nothing OrElse Not htDBData.ContainsKey(sStoredID) Then
                        lstFromDMLocal.Add(l1)
                    Else
                        ' The stored copy is compared with the id as the data manager hands it.
                        htDBData(sStoredID).external_id = l1.external_id
                        ' The stored id is copied onto the incoming record before the comparison
                        ' below. Both sides therefore carry the same id, and later SQL can address
                        ' the existing row.
                        If l1.id <= 0 Then
                            l1.id = htDBData(sStoredID).id
                        End If
                        ' A user's picture link is set by the pictures sync, not by the source: one the source leaves unset keeps the stored link.
                        If TypeOf l1 Is UserData AndAlso CType(l1, UserData).picture_id <= 0 Then CType(l1, UserData).picture_id = htDBData(sStoredID).picture_id

                        ' This relies on BaseData's own <> comparison. A record equal to its
                        ' stored copy is dropped here and is never written or reported as changed.
                        If CType(htDBData(sStoredID), BaseData) <> l1 Then
                            lstFromDMLocal.Add(l1)
                        End If

                        ' Dependencies are mapped only for records that already exist in the
                        ' database. New records reach SynchronizeGeneric without this call.
                        l1.MapBaseDataDependencies()
                    End If
                Next
            Next

            'Now all the items of the "original_user" have an ID (useful for future SQL commands, and only need to sync if they have a different value) 
            If (lstFromDMLocal.Count > 0) Then

                'Build our insert/update commands based ont he schema of the table and our limited list to sync and the parameters to match - this minimizes SQL stuff  
                Dim lstSynchFields As New List(Of String)
                Dim lstSyncFieldsLastSync As New List(Of String)
                Dim dtPostOperations As New DataTable 'This is for updating extra fields after a sync operation

                'Get the statics for the users table (of bools and dates, everything else should be strings)

                Dim lstPostProcessedFields As New List(Of BaseData)

                'This is a bit slow, but Simplifies tables on the Frontend - ids can be filled on the forntend instead of the server.  This is the only place where it is set other than the DB Sync
                For Each fld As FieldInfo In lstFields
                    'Skip any ignored fields                    
                    If (lstIgnoreFields Is Nothing OrElse Not lstIgnoreFields.Contains(fld.Name)) Then
                        Dim bMatch As Boolean = False
                        'And fields that are marked as read only
                        For Each att In fld.CustomAttributes
                            If att.AttributeType Is GetType(FieldNotSynchronized) Then
                                bMatch = True
                                Exit For
                            End If
                        Next
                        If Not bMatch Then
                            ' The lstDependencies column holds the whole source record, not a
                            ' field value. It is read back as drRow("lstDependencies") when
                            ' syncing, so that call needs the column, and every synced type must
                            ' expose an unignored lstDependencies field.
                            If fld.Name.Equals("lstDependencies") Then
                                'This is a special flag to carry transient other records not needed for sync.
                                dtPostOperations.Columns.Add(fld.Name, GetType(BaseData))
                            ElseIf fld.Name <> "id" Or bIsLastZone Then
                                'Ignore the User ID 
                                lstSynchFields.Add(fld.Name)
                                lstSyncFieldsLastSync.Add(fld.Name)
                                ' A DataColumn cannot be typed as Nullable(Of Date), so nullable
                                ' dates get a plain Date column and missing values are stored as
                                ' DBNull.
                                If fld.FieldType Is GetType(Date?) Then
                                    dtPostOperations.Columns.Add(fld.Name, GetType(Date))
                                Else
                                    dtPostOperations.Columns.Add(fld.Name, fld.FieldType)
                                End If
                            End If
                        End If
                    End If
                Next

                For Each a As BaseData In lstFromDMLocal
                    If a IsNot Nothing Then
                        Dim drRow As DataRow = dtPostOperations.NewRow
                        For Each fld As FieldInfo In lstFields
                            'Skip any ignored fields                    
                            If (lstIgnoreFields Is Nothing OrElse Not lstIgnoreFields.Contains(fld.Name)) Then
                                Dim bMatch As Boolean = False
                                'And fields that are marked as read only
                                For Each att In fld.CustomAttributes
                                    If att.AttributeType Is GetType(FieldNotSynchronized) Then
                                        bMatch = True
                                        Exit For
                                    End If
                                Next

                                ' A MaxStringLength attribute truncates the value before it is
                                ' stored. For example, with a limit of 10 a 25 character value
                                ' keeps its first 10 characters. The limit is read from the
                                ' attribute's first named argument, and a Nothing value is left as
                                ' DBNull.
                                Dim sDBMaxLen As String = Nothing
                                For Each att In fld.CustomAttributes
                                    If att.AttributeType Is GetType(MaxStringLength) Then
                                        Dim iMax As Integer = CInt(att.NamedArguments(0).TypedValue.Value)
                                        If iMax > 0 Then
                                            Dim sVal As String = fld.GetValue(a)
                                            If sVal Is Nothing Then
                                                Exit For
                                            Else
                                                sVal = sVal.Substring(0, Math.Min(iMax, sVal.Length))
                                                sDBMaxLen = sVal
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next
                                ' id is never sent as a column, except for user_occupancy rows,
                                ' where it is part of the synced data.
                                If Not bMatch AndAlso (fld.Name <> "id" Or bIsLastZone) Then
                                    If fld.Name.Equals("lstDependencies") Then
                                        'This is a special flag to carry transient other records not needed for sync.
                                        drRow(fld.Name) = a
                                    ElseIf fld.GetValue(a) Is Nothing Then
                                        drRow(fld.Name) = DBNull.Value
                                    ElseIf fld.Name = "external_id" Then
                                        ' external_id is always stored with this data manager's
                                        ' prefix, whether or not the source sent it already
                                        ' prefixed.
                                        drRow(fld.Name) = GetExternalIDWithPrefix(sender, fld.GetValue(a))
                                    ElseIf sDBMaxLen IsNot Nothing Then
                                        drRow(fld.Name) = sDBMaxLen
                                    Else
                                        drRow(fld.Name) = fld.GetValue(a)
                                    End If
                                End If
                            End If
                        Next
                        dtPostOperations.Rows.Add(drRow)
                    End If
                Next

                'Now for each row in the rows to update, check the database and see if it is different then what is being set.  If it is different, update it here

                Dim bConnProvided As Boolean = (conn IsNot Nothing)
                ' A connection passed in means the caller owns the transaction and the closing. In
                ' that case this method neither closes anything nor raises RecordsAddedOrUpdated,
                ' so callers that pass a connection collect changed records through lstByRefOut
                ' instead.
                Dim iTotalChanged As Integer = 0

                Try
                    If Not bConnProvided Then
                        'Start a transaction if we didn't
                        conn = m_dbConn.CreateDbConnection(sErr)
                        conn.Open()
                        trans = conn.BeginTransaction
                    End If

                    'Map ALL DB fields to IN Memory (except ID) for syncing here
                    Dim tco As New Ralvaria.DatabaseSync.TableMapping(lstSynchFields, lstSyncFieldsLastSync)
                    Dim lngCounter As Integer = 0
                    Call Ralvaria.DatabaseSync.cSynchronizeGeneric.ClearDynamicCommands()

                    Dim lst1000DataRows As List(Of List(Of DataRow)) = New List(Of List(Of DataRow))
                    Dim lstDataRows = New List(Of DataRow)
                    For Each drRow As DataRow In dtPostOperations.Rows
                        lstDataRows.Add(drRow)
                    Next
                    Do While lstDataRows.Any
                        ' DatabaseSyncRecordCount sets how many rows go into each committed chunk,
                        ' and it must be positive. With zero, Take returns nothing and Skip
                        ' removes nothing, so this loop never ends.
                        lst1000DataRows.Add(lstDataRows.Take(My.Settings.DatabaseSyncRecordCount).ToList)
                        lstDataRows = lstDataRows.Skip(My.Settings.DatabaseSyncRecordCount).ToList
                    Loop

                    For Each l As List(Of DataRow) In lst1000DataRows
                        For Each drRow As DataRow In l
                            Dim iNumChanges As Integer = 0
                            Dim iID As Integer = -1
                            Dim sErrDetail As String = ""
                            ' iNumChanges and iID come back from SynchronizeGeneric. iID holds the
                            ' row id, which is used below for records that were just inserted.
                            bSuccess = SynchronizeGeneric(drRow, sTable, "", tco, Not bIsLastZone, conn, trans, iNumChanges, sErr, True, True, False, False, False, iID, False, bIsLastZone, "", sErrDetail, m_ThumbnailSize, m_ThumbnailQuality, m_dbConn, drRow("lstDependencies"))

                            If Not bSuccess Then
                                Dim sRowErrorDetail As String = ""
                                If dtPostOperations IsNot Nothing AndAlso drRow IsNot Nothing Then

                                    sRowErrorDetail = sTable & vbCrLf
                                    For iCol As Integer = 0 To dtPostOperations.Columns.Count - 1
                                        sRowErrorDetail = sRowErrorDetail & dtPostOperations.Columns(iCol).ColumnName & ": " & drRow(iCol).ToString & vbCrLf
                                    Next
                                    sErr = sErr & vbCrLf & sRowErrorDetail
                                End If
                                RaiseLoggedEvent(GetGuidForSender(sender), "Error Synchronizing Record: " & sErr, LOG_TYPE.ERROR)
                                Exit For
                            Else
                                'Update the ID for any new recods to reference them again below
                                If lstFromDMLocal(lngCounter).id <= 0 AndAlso iID > 0 Then
                                    ' Records inserted here get their new database id. This lets
                                    ' callers use the id right after the call, for example the UDF
                                    ' pass in UserUpdatedHandler, which builds its rows from u.id.
                                    lstFromDMLocal(lngCounter).id = iID
                                End If


                                'If something was changed and we haven't passed our sync threshold then
                                If iNumChanges > 0 Then
                                    ' Only records where SynchronizeGeneric reported a change are
                                    ' passed on to listeners or to lstByRefOut.
                                    lstPostProcessedFields.Add(lstFromDMLocal(lngCounter))
                                    If lstByRefOut IsNot Nothing Then
                                        lstByRefOut.Add(lstFromDMLocal(lngCounter))
                                    End If
                                End If

                                iTotalNumChanged += iNumChanges
                                lngCounter += 1
                            End If

                        Next
                        ' After this log the chunk is committed and a new transaction is begun on
                        ' the same connection. This also happens when the caller supplied the
                        ' connection. Because trans is ByRef, the caller's variable ends up
                        ' holding that new transaction, and the caller must commit or dispose that
                        ' one, not the one it passed in.
                        RaiseLoggedEvent(GetGuidForSender(sender), sTable & " Updated " & lngCounter & "/" & lstFromDMLocal.Count, LOG_TYPE.VERBOSE)

                        'Commit the database update in chunks to not keep the connection open forever
                        trans.Commit()
                        trans = conn.BeginTransaction
                    Next

                Catch ex As Exception
                    bSuccess = False
                    RaiseLoggedEvent(GetGuidForSender(sender), "Error Synchronizing Table: " & sTable & vbCrLf & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
                Finally

                    ' Only a connection opened by this method is committed or rolled back and
                    ' closed here. Chunks committed earlier stay committed even when a later chunk
                    ' fails.
                    If Not bConnProvided Then
                        Try
                            'Close the transaction or close the connection if they were passed as paramters
                            If trans IsNot Nothing Then
                                If bSuccess Then
                                    trans.Commit()
                                Else
                                    trans.Rollback()
                                End If
                                trans.Dispose()
                                trans = Nothing
                            End If
                            If conn IsNot Nothing Then
                                If conn.State = ConnectionState.Open Then
                                    conn.Close()
                                End If
                                conn.Dispose()
                                conn = Nothing
                            End If
                        Catch exY As Exception
                            RaiseLoggedEvent(GetGuidForSender(sender), "CRITICAL Error Synchronizing Table: " & sTable & vbCrLf & GetExceptionText(exY, 25), LOG_TYPE.ERROR)
                        End Try
                    End If
                End Try


                ' The event is skipped when the caller supplied the connection; see the note on
                ' bConnProvided.
                If Not bConnProvided AndAlso lstPostProcessedFields.Count > 0 Then
                    'We only want to do Post Processing if the record was actually changed.
                    'And if there were records changed then indicate that here.
                    RaiseRecordsAddedOrUpdated(sender, lstPostProcessedFields)
                End If

            Else
                RaiseLoggedEvent(GetGuidForSender(sender), "No Data Was Changed", LOG_TYPE.DEBUG)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the first name in a comma-separated table list is used. LIMIT 0 reads the column layout
    ''' without returning rows.
    ''' </summary>
    Private Function BuildInsertCommandUsingDBSchema(sTableName As String, lstFields As List(Of String), conn As DbConnection, trans As DbTransaction) As DbCommand
        Dim sSQL As String = ""
        Dim dcCmd As DbCommand = m_dbConn.NewDbCommand("", conn)
        If trans IsNot Nothing Then
            dcCmd.Transaction = trans
        End If

        'Sometimes a table/data manager updates multiple tables in one call.  We can pass them here seperated by commas
        'Take the firs table specified when building the insert command.
        Try
            Dim sArray() = sTableName.Split(CChar(","))
            sTableName = sArray(0)
        Catch ex As Exception

        End Try


        'Build from the DB.
        Dim dr As DbDataReader = Nothing
        Dim cmdGetDef As DbCommand = m_dbConn.NewDbCommand("SELECT * FROM " & sTableName & " LIMIT 0", conn)
        Try
            If trans IsNot Nothing Then
                cmdGetDef.Transaction = trans
            End If
            dr = cmdGetDef.ExecuteReader

            sSQL = "INSERT INTO " & sTableName & " ("
            Dim sFields As String = ""
            For i = 0 To dr.FieldCount - 1
                If lstFields.Contains(dr.GetName(i)) Then
                    sFields &= dr.GetName(i) & ","
                    ' Picture image columns are bound as binary. Every other parameter type comes
                    ' from the column's field type.
                    If sTableName = "pictures" AndAlso (dr.GetName(i) = "picture" Or dr.GetName(i) = "tiny" Or dr.GetName(i) = "thumbnail") Then
                        dcCmd.Parameters.Add(m_dbConn.NewDbParameter("@" & dr.GetName(i), DbType.Binary, Nothing))
                    Else
                        'This converts "system.type" to "DBType into the database type
                        dcCmd.Parameters.Add(m_dbConn.NewDbParameter("@" & dr.GetName(i), ToDbType(dr.GetFieldType(i)), Nothing))
                    End If
                End If
            Next
            sFields = sFields.TrimEnd(CChar(","))
            ' Columns follow the table's order, not the order of lstFields. For example, table
            ' columns id,name with lstFields {name,id} give INSERT INTO t (id,name) VALUES
            ' (@id,@name).
            sSQL &= sFields & ") VALUES (@" & sFields.Replace(",", ",@") & ")"
            dcCmd.CommandText = sSQL
        Catch ex As Exception

        Finally
            dr.Close()
        End Try
        Return dcCmd
    End Function

    ''' <summary>
    ''' id is never put in the SET list. bUseNameInsteadofID switches the row match from id to name.
    ''' </summary>
    Private Function BuildUpdateCommandUsingDbSchema(sTableName As String, lstFields As List(Of String), conn As DbConnection, trans As DbTransaction, bUseNameInsteadofID As Boolean) As DbCommand
        Dim sSQL As String = ""
        Dim dcCmd As DbCommand = m_dbConn.NewDbCommand("", conn)
        If trans IsNot Nothing Then
            dcCmd.Transaction = trans
        End If
        'Build from the DB.
        Dim dr As DbDataReader = Nothing
        'Sometimes a table/data manager updates multiple tables in one call.  We can pass them here seperated by commas
        'Take the firs table specified when building the insert command.
        Try
            Dim sArray() = sTableName.Split(CChar(","))
            sTableName = sArray(0)
        Catch ex As Exception

        End Try
        Dim cmdGetDef As DbCommand = m_dbConn.NewDbCommand("SELECT * FROM " & sTableName & " LIMIT 0", conn)
        If trans IsNot Nothing Then
            cmdGetDef.Transaction = trans
        End If
        Try


            dr = cmdGetDef.ExecuteReader


            sSQL = "UPDATE " & sTableName & " SET "
            For i = 0 To dr.FieldCount - 1
                If lstFields.Contains(dr.GetName(i)) Then
                    If dr.GetName(i) <> "id" Then
                        sSQL &= dr.GetName(i) & "=@" & dr.GetName(i) & ","
                    End If
                    If (sTableName = "pictures" AndAlso (dr.GetName(i) = "picture" Or dr.GetName(i) = "tiny" Or dr.GetName(i) = "thumbnail")) _
                            OrElse (sTableName = "fingerprints" AndAlso (dr.GetName(i) = "template" Or dr.GetName(i) = "raw_data")) Then
                        dcCmd.Parameters.Add(m_dbConn.NewDbParameter("@" & dr.GetName(i), DbType.Binary, Nothing))
                    Else
                        dcCmd.Parameters.Add(m_dbConn.NewDbParameter("@" & dr.GetName(i), ToDbType(dr.GetFieldType(i)), Nothing))
                    End If
                End If
            Next
            sSQL = sSQL.TrimEnd(CChar(","))

            If bUseNameInsteadofID Then
                sSQL &= " WHERE name=@name"
            Else
                sSQL &= " WHERE id=@id"
            End If
            dcCmd.Parameters.Add(m_dbConn.NewDbParameter("@id", DbType.Int32, Nothing))
            dcCmd.CommandText = sSQL
        Catch ex As Exception
        Finally
            dr.Close()
        End Try
        Return dcCmd
    End Function

    ''' <summary>
    ''' Parses with the exact formats first, in the given order and with the invariant culture.
    ''' After that CDate tries the current culture. Text that neither can read becomes the current
    ''' UTC insert time, without any error.
    ''' </summary>
    Private Function makeDate(sDate As String) As Date
        Dim aDateFormats As String() = New String() {"M/d/yyyy h:mm:ss tt", "yyyy-MM-dd HH:mm:ss", "MM/dd/yyyy h:mm:ss tt", "MM/dd/yyyy hh:mm:ss tt", "M/d/yyyy hh:mm:ss tt", "MM/dd/yyyy HH:mm:ss", "M/d/yyyy HH:mm:ss"}
        Dim bSucceed As Boolean = False
        Dim dt As Date
        Dim myProvider As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        For i As Integer = 0 To aDateFormats.Length - 1
            Try
                dt = Date.ParseExact(sDate, aDateFormats(i), myProvider)
                bSucceed = True
            Catch ex As Exception

            End Try
            If bSucceed Then Exit For
        Next

        If Not bSucceed Then
            'Try to us more lenient time format strings here:
            Try
                dt = CDate(sDate)
                bSucceed = True
            Catch ex As Exception
                dt = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert
            End Try
        End If
        Return dt
    End Function

#End Region

#Region "Activity Updates"


    Public Function InsertActivityForDataManagerObjectUpdate(o As BaseData, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As Boolean
        Dim bSuccess As Boolean = False

        If TypeOf (o) Is UserData Then
            bSuccess = g_ExternalDataManager.InsertActivityForDataManagers(o.id, ActivityType.USER_ROW_UPDATE, Nothing, conn, trans)
        ElseIf TypeOf (o) Is GroupUserData Then
            bSuccess = g_ExternalDataManager.InsertActivityForDataManagers(o.id, ActivityType.GROUP_USER_ROW_UPDATE, Nothing, conn, trans)
        ElseIf TypeOf (o) Is BadgeData Then
            bSuccess = g_ExternalDataManager.InsertActivityForDataManagers(o.id, ActivityType.BADGE_ROW_UPDATE, Nothing, conn, trans)
        ElseIf TypeOf (o) Is PictureData Then
            bSuccess = g_ExternalDataManager.InsertActivityForDataManagers(o.id, ActivityType.PICTURE_ROW_UPDATE, Nothing, conn, trans)
        End If
        Return bSuccess
    End Function

    Public Function SendLiveActivity(req As LiveActivityRequest, ByRef sErr As String) As LiveActivityResult Implements IExternalDataManager.SendLiveActivity
        Dim actResult As LiveActivityResult = Nothing
        'Send the request to the first Datamanger with live activities enabled
        For Each key As Guid In m_CurrentDataManagers.Keys
            Dim dmWrapper As IndividualDataManagerWrapper = m_CurrentDataManagers(key)
            If dmWrapper.DataManager IsNot Nothing Then
                Dim hs As Hashtable = dmWrapper.DataManager.GetSettings()
                ' The first manager that has live activities enabled and returns a result wins. If
                ' none accepts, sErr holds whatever the last attempted manager set.
                If hs IsNot Nothing AndAlso hs.ContainsKey("send_xpe_live_activities") AndAlso CType(hs("send_xpe_live_activities"), Boolean) Then
                    'This datamanager supports live events
                    actResult = dmWrapper.DataManager.SendLiveActivity(req, sErr)
                    If actResult IsNot Nothing Then
                        'This DM accepted the live activity
                        Exit For
                    End If
                End If
            End If
        Next
        Return actResult
    End Function

    ''' <summary>
    ''' Queues one activities_for_data_managers row per data manager that should receive this
    ''' activity or record change. ad returns the loaded record.
    ''' </summary>
    Public Function InsertActivityForDataManagers(iInsertedID As Integer, iActivityType As ActivityType, ByRef ad As BaseData,
                                                  ByVal conn As DbConnection, ByVal trans As DbTransaction) As Boolean
        'For insertions of users or pictures, get the user external Id.  If the DM has a prefix and the external ID of the badge/user doesn't have this prefix do not add it to the queue

        Dim bSuccess As Boolean = False
        Dim drList As DataRowCollection = Nothing
        Dim sBadgeExternalID As String = ""
        ' VERIFY_ACTIVITY reuses this query with each badge_activities replaced by
        ' verify_activities, giving "SELECT verify_activities.*, badges.external_id as
        ' badge_external_id FROM verify_activities LEFT JOIN badges on
        ' badges.id=verify_activities.badge_id where verify_activities.id=…".
        Dim sSQL = "SELECT badge_activities.*, badges.external_id as badge_external_id FROM badge_activities LEFT JOIN badges on badges.id=badge_activities.badge_id where badge_activities.id=" & iInsertedID
        Dim sErr As String = ""

        'If iInsertedID is negative, then we want to do nothing, but return false
        If iInsertedID < 0 Then Return False

        ' Negative ids return False before this point. Zero is still looked up.
        Select Case iActivityType
            Case ActivityType.BADGE_ACTIVITY
                'Query to get the inserted or update activity
                drList = m_dbConn.GetDataRowsBySQL(sSQL, conn, trans, sErr)
                If drList IsNot Nothing AndAlso drList.Count = 1 Then
                    ad = New BadgeActivityData(drList(0))
                End If
            ' Muster activities join badges on badge_no, not on badge id.
            Case ActivityType.MUSTER_ACTIVITY
                'Query to get the inserted or update activity
                sSQL = "SELECT muster_activities.*, badges.external_id as badge_external_id FROM muster_activities LEFT JOIN badges on badges.badge_no = muster_activities.badge_no where muster_activities.id=" & iInsertedID
                drList = m_dbConn.GetDataRowsBySQL(sSQL, conn, trans, sErr)
                If drList IsNot Nothing AndAlso drList.Count = 1 Then
                    ad = New MusterActivityData(drList(0))
                End If
            Case ActivityType.VERIFY_ACTIVITY
                'Query to get the inserted or update activity
                drList = m_dbConn.GetDataRowsBySQL(sSQL.Replace("badge_activities", "verify_activities"), conn, trans, sErr)
                If drList IsNot Nothing AndAlso drList.Count = 1 Then
                    ad = New VerifyActivityData(drList(0))
                End If
            Case ActivityType.ALARM_ACTIVITY
                'Query to get the inserted or update activity
                sSQL = "SELECT *, external_id as badge_external_id from alarm_activities where id=" & iInsertedID
                drList = m_dbConn.GetDataRowsBySQL(sSQL, conn, trans, sErr)
                If drList IsNot Nothing AndAlso drList.Count = 1 Then
                    ad = New AlarmActivityData(drList(0))
                End If
            ' For row updates, the row's own external_id is aliased as badge_external_id, so
            ' routing by prefix uses the record itself.
            Case ActivityType.USER_ROW_UPDATE
                'Query to get the inserted or update activity
                sSQL = "SELECT *, external_id as badge_external_id from users where id=" & iInsertedID
                drList = m_dbConn.GetDataRowsBySQL(sSQL, conn, trans, sErr)
                If drList IsNot Nothing AndAlso drList.Count = 1 Then
                    ad = New UserData(drList(0))
                End If
            Case ActivityType.GROUP_USER_ROW_UPDATE
                'Query to get the inserted or update activity
                sSQL = "SELECT *, external_id as badge_external_id from groups_users where id=" & iInsertedID
                drList = m_dbConn.GetDataRowsBySQL(sSQL, conn, trans, sErr)
                If drList IsNot Nothing AndAlso drList.Count = 1 Then
                    ad = New GroupUserData(drList(0))
                End If
            Case ActivityType.BADGE_ROW_UPDATE
                'Query to get the inserted or update activity
                sSQL = "SELECT *, external_id as badge_external_id from badges where id=" & iInsertedID
                drList = m_dbConn.GetDataRowsBySQL(sSQL, conn, trans, sErr)
                If drList IsNot Nothing AndAlso drList.Count = 1 Then
                    ad = New BadgeData(drList(0))
                End If
            Case ActivityType.PICTURE_ROW_UPDATE
                'Query to get the inserted or update activity
                sSQL = "SELECT *, external_id as badge_external_id from pictures where id=" & iInsertedID
                drList = m_dbConn.GetDataRowsBySQL(sSQL, conn, trans, sErr)

                'Any picture update would also want to insert an activity for an update to the user table as well (this would also indicate to update tables that something 
                'changed on the user, such as new bage lists where the picture user.picture_id is the same, but the underlying picture has changed.
                If drList IsNot Nothing AndAlso drList.Count = 1 Then
                    ad = New PictureData(drList(0))
                End If
        End Select

        ' The routing id is taken only when exactly one row was found. Otherwise the activity
        ' counts as generic and goes to every wrapper.
        If drList IsNot Nothing AndAlso drList.Count = 1 Then
            sBadgeExternalID = NullToString(drList(0)("badge_external_id"), "")
        End If


        If ad IsNot Nothing Then
            Dim lstDataManagers As New List(Of Guid)
            For Each key As Guid In m_CurrentDataManagers.Keys
                Dim dmWrapper As IndividualDataManagerWrapper = m_CurrentDataManagers(key)
                If dmWrapper.DataManager IsNot Nothing AndAlso (iActivityType = ActivityType.USER_ROW_UPDATE Or iActivityType = ActivityType.GROUP_USER_ROW_UPDATE Or iActivityType = ActivityType.BADGE_ROW_UPDATE Or iActivityType = ActivityType.PICTURE_ROW_UPDATE) Then
                    Dim hs As Hashtable = dmWrapper.DataManager.GetSettings()
                    If hs IsNot Nothing AndAlso hs.ContainsKey("send_xpe_record_updates") Then
                        ' send_xpe_record_updates set to False skips a manager only for row
                        ' updates. Badge, muster, verify and alarm activities still reach it, and
                        ' a missing key counts as enabled.
                        If hs("send_xpe_record_updates") = False Then
                            Continue For
                        End If
                    End If
                End If

                If String.IsNullOrEmpty(sBadgeExternalID) Then
                    'Generic badge records: Send to all enabled data managers
                    lstDataManagers.Add(key)
                Else
                    'The user/badge has an external ID.  Only send this record to the data managers that have a matching prefix
                    If sBadgeExternalID.StartsWith(dmWrapper.Prefix) Then
                        ' An empty Prefix matches every id, so a manager without a prefix receives
                        ' every record.
                        lstDataManagers.Add(key)
                    End If
                End If
            Next


            For Each key As Guid In lstDataManagers
                Dim lstParams As New List(Of DbParameter)
                lstParams.Add(m_dbConn.NewDbParameter("activity_id", DbType.Int32, iInsertedID))
                lstParams.Add(m_dbConn.NewDbParameter("activity_type", DbType.Int32, iActivityType))
                lstParams.Add(m_dbConn.NewDbParameter("dm_guid", DbType.Guid, key))
                lstParams.Add(m_dbConn.NewDbParameter("processed", DbType.Boolean, False))
                lstParams.Add(m_dbConn.NewDbParameter("updated_at", DbType.DateTime2, UtcNowForDBInsert))
                lstParams.Add(m_dbConn.NewDbParameter("created_at", DbType.DateTime2, UtcNowForDBInsert))
                Dim sSQLInsert = "INSERT INTO activities_for_data_managers  (activity_id,  activity_type, dm_guid,  processed, updated_at, created_at) 
                                                              VALUES (@activity_id, @activity_type, @dm_guid,@processed,@updated_at,@created_at)"
                Dim sErrInsert As String = ""
                ' A failed queue insert is only logged.
                If m_dbConn.ExecuteNonQuery(sSQLInsert, lstParams, sErrInsert, conn, trans) < 0 Then
                    modServiceOnly.WriteLogService("Error Adding Activity to activities_for_data_managers:" & sErrInsert, LOG_TYPE.ERROR, LOG_SOURCE.Service)
                End If

            Next
            ' True means a record was loaded and routing ran. It does not mean every queue insert
            ' succeeded. If a caller passes in a non-Nothing ad and no row is found, that ad is
            ' kept and is still queued.
            bSuccess = True
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Returns the child rows that are stored under the given parents and carry this data manager's
    ''' prefix, but are missing from lstData. They are bare BaseData objects with only external_id
    ''' set. The result is empty when a query fails or no parents are given.
    ''' </summary>
    Private Function GetChildDeletedRecords(sender As Object, sTableParent As String, sTable As String, lstParentRecords As List(Of BaseData), lstData As List(Of BaseData), sParentFieldMapping As String, bParentFieldQuotes As Boolean, Optional bCheckDeletedAt As Boolean = True, Optional conn As DbConnection = Nothing) As List(Of BaseData)
        Dim lstEmpties As New List(Of BaseData) 'Keep track of anything that has a parent record in our list, but doesn't have a child record in our data manager list.
        If Not String.IsNullOrEmpty(sParentFieldMapping) AndAlso lstParentRecords IsNot Nothing AndAlso lstParentRecords.Count > 0 Then

            Dim sParentMapping As String = ""
            For Each t In lstParentRecords
                sParentMapping = sParentMapping & IIf(bParentFieldQuotes, "'", "") & Replace(GetExternalIDWithPrefix(sender, NullToString(t.external_id, "")), "'", "''") & IIf(bParentFieldQuotes, "'", "") & ","
            Next
            ' Parent ids are prefixed and, when bParentFieldQuotes is set, quoted with embedded
            ' quotes doubled.
            sParentMapping = sParentMapping.TrimEnd(",")
            'Get all child IDs currently se in the external datamanager
            Dim sSQL As String = "SELECT id, external_id from " & sTable & " WHERE external_id is not null AND external_id <> '' AND " & sParentFieldMapping & " IN (SELECT id FROM " & sTableParent & " WHERE external_id IN(" & sParentMapping & "))"

            'Add a prefix if needed
            Dim sPrefix As String = GetPrefixForSender(sender)
            If Not String.IsNullOrEmpty(sPrefix) Then
                sPrefix = sPrefix.TrimEnd("_")
                ' The trailing underscore is trimmed and then matched as a literal. For example,
                ' prefix AB_ becomes LIKE 'AB\_%' ESCAPE '\', so underscore does not act as a
                ' single-character wildcard.
                sSQL &= " AND external_id LIKE '" & Replace(sPrefix, "'", "''") & "\_%' ESCAPE '\'"
            End If

            ' When bCheckDeletedAt is set, rows already marked deleted are not returned again.
            If bCheckDeletedAt Then
                sSQL = sSQL & " AND deleted_at IS NULL "
            End If
            RaiseLoggedEvent(GetGuidForSender(sender), "DB Query for deleted records: " & sSQL, LOG_TYPE.DEBUG)
            Dim sErr As String = ""
            Dim hmSourceRows As New HashSet(Of String)
            Dim drList As DataRowCollection = m_dbConn.GetDataRowsBySQL(sSQL, conn, Nothing, sErr)
            If drList IsNot Nothing Then
                'Create a hashtable of all IDs returned from our DM
                For Each a As BaseData In lstData
                    If a IsNot Nothing Then
                        hmSourceRows.Add(a.external_id)
                    End If
                Next
                'Now look for records in the "retrieved list" that does not exist in the hashtable means that the record was removed
                For Each r As DataRow In drList
                    ' Matching is by exact external_id, so the ids in lstData must be built with
                    ' the same prefix as the stored ones.
                    If Not hmSourceRows.Contains(r("external_id")) Then
                        'Add this null row to the list of other entires to remove
                        Dim b As BaseData = New BaseData
                        b.external_id = r("external_id")

                        lstEmpties.Add(b)
                    End If
                Next
            End If


        End If
        Return lstEmpties
    End Function

    Public Function PurgeActivities() As Boolean
        'Delete any activies that are older than a certain date for each data manager
        'This is reset each time the service is reloaded
        Dim bSuccess = True
        ' An exception from any one manager stops the purge for all managers after it and returns
        ' False.
        Try
            Dim sPurged As String = ""
            For Each kvp As Guid In m_CurrentDataManagers.Keys
                Dim dmw As IndividualDataManagerWrapper = m_CurrentDataManagers(kvp)
                If dmw.DataManager IsNot Nothing Then
                    Dim sErrA As String = ""
                    Dim hs As Hashtable = dmw.DataManager.GetSettings()
                    Dim iFrequency As Integer = -1
                    Dim sPrefix As String = ""
                    Dim bEnableDeleteActivityTimer As Boolean = False
                    ' Purge settings are read only when the stored dm_guid matches the key.
                    ' Otherwise the timer stays off and nothing is deleted for that manager.
                    If hs.ContainsKey("dm_guid") AndAlso hs("dm_guid").ToString = kvp.ToString Then


                        If hs.ContainsKey("dm_activity_delete_frequency") Then
                            iFrequency = CInt(hs("dm_activity_delete_frequency"))
                        End If

                        If hs.ContainsKey("id_prefix") Then
                            sPrefix = CStr(hs("id_prefix"))
                        End If

                        If hs.ContainsKey("dm_enable_delete_activities_timer") Then
                            bEnableDeleteActivityTimer = CBool(hs("dm_enable_delete_activities_timer"))
                        End If

                    End If

                    If bEnableDeleteActivityTimer Then
                        Dim iDeletedCount As Integer = cBaseDataManager.ClearExternalBadgeActivities(kvp, iFrequency, m_dbConn, sPrefix, sErrA)
                        ' A negative count means the purge failed. Its error text is added to the
                        ' log.
                        If iDeletedCount > 0 Then
                            sPurged = sPurged & "Deleted " & iDeletedCount & " old activities for " & dmw.DMType.ToString & vbCrLf
                        ElseIf iDeletedCount = 0 Then
                            sPurged = sPurged & "Deleted 0 activities for " & dmw.DMType.ToString & vbCrLf
                        Else
                            sPurged = sPurged & "Error Deleting activities for " & dmw.DMType.ToString & sErrA & vbCrLf
                        End If

                    End If
                End If
            Next

            sPurged = sPurged.Trim
            WriteLogService("Purged Activities:" & vbCrLf & sPurged, LOG_TYPE.DEBUG, LOG_SOURCE.Service)
        Catch ex As Exception
            bSuccess = False
            WriteLogService("Error deleting activities from PurgeActivities:" & ex.Message, LOG_TYPE.ERROR, LOG_SOURCE.Service)
        End Try
        Return bSuccess
    End Function

#End Region

End Class
