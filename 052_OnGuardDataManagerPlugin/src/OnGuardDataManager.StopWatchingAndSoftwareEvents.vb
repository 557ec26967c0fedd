' Maps OnGuard change events into the application's own data records and passes them on to the
' base manager's handlers. Events arrive either as OpenAccess message-queue payloads or as WMI
' management objects, and the m_bUseOpenAccess flag decides which mapping and teardown path
' applies. ProcessMessageQueueSoftwareEventList unpacks a queued payload and hands it to
' ProcessSoftwareEvent. ProcessSoftwareEvent picks a mapper by list type, gathers the mapped
' records into the caller's list, and sends them to the activity, removal or update handler.
' Smaller handlers raise user and badge notifications and relink badges to users, and
' StopWatchingTables shuts down whichever event source is active before the base teardown runs.
Imports System.Data.Common
Imports System.Management
Imports Newtonsoft.Json.Linq
Imports System.Text
Imports DataManagerBase
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Models


Partial Public Class OnGuardDataManager
    Inherits cBaseDataManager



    ''' <summary>
    ''' Every item must be a BadgeData, because the For Each conversion throws on any other type.
    ''' Each badge is passed with an empty second argument before the whole list is raised as
    ''' removed.
    ''' </summary>
    Private Sub EventBadgeRemovedHandler(lst As List(Of BaseData))
        For Each oBD As BadgeData In lst
            UpdateGroupsUsersForSingleBadge(oBD.external_id, "")
        Next
        RaiseBadgesRemoved(lst)
    End Sub

    ''' <summary>
    ''' Raises the update first and then handles each user that is not Nothing and has an external
    ''' id. For each such user, it links matching badges in the database and queues the user for a
    ''' picture check.
    ''' </summary>
    Private Sub EventUserCreatedHandler(lst As List(Of BaseData))
        RaiseUsersUpdated(lst) 'Trigger a NuGet Update of the Users.
        For Each item As UserData In lst
            If Not (item Is Nothing) AndAlso Not String.IsNullOrEmpty(item.external_id) Then
                ' Single quotes are doubled so the id stays inside its SQL string literal; for
                ' example, ab'c becomes ab''c.
                Dim sExternalId As String = item.external_id.Replace("'", "''")
                ' Badges whose external_data_2 holds the user's external id get that user's row
                ' id. If no users row matches, the subquery yields NULL, so those badges get a
                ' NULL user_id.
                g_dbConn.ExecuteNonQuery($"UPDATE badges set user_id = (SELECT id from users where users.external_id = '{sExternalId}') WHERE badges.external_data_2 = '{sExternalId}'")

                ' The unescaped external id is queued, because the escaping above only applies to
                ' the SQL text.
                AddUserToCheckForPictures(item.external_id)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same flow as the created handler, except that no badges are relinked.
    ''' </summary>
    Private Sub EventUserUpdateHandler(lst As List(Of BaseData))
        RaiseUsersUpdated(lst) 'Trigger a NuGet Update of the Users.
        For Each item As UserData In lst
            If Not (item Is Nothing) AndAlso Not String.IsNullOrEmpty(item.external_id) Then

                AddUserToCheckForPictures(item.external_id)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The removal is raised before logging. The log line lists each user as first name, last name
    ''' and external id, separated by commas; for two users it reads "A B 1,C D 2" once the trailing
    ''' comma is trimmed.
    ''' </summary>
    Private Sub EventUserRemovedHandler(lst As List(Of BaseData))
        RaiseUsersRemoved(lst)   'Trigger a NuGet UnAssign of those To-Be Removed Users, so that their Assets can be released.
        Dim sList As String = "" 'Report the to-be-Removed User(s).
        For Each item As UserData In lst
            sList = sList & item.first_name & " " & item.last_name & " " & item.external_id & ","
        Next
        sList = sList.TrimEnd(","c)
        RaiseLoggedEvent("OnGuard Event Users Removed: " & sList, LOG_TYPE.WARNING)
    End Sub

    ''' <summary>
    ''' Logs a WMI watcher event as a warning: a header naming sType, followed by the object's dump
    ''' from PrintManagementObject.
    ''' </summary>
    Private Sub WatcherEventFoundHandler(e As ManagementBaseObject, sType As String)
        Dim strLog As String
        strLog = "Watched Event for " & sType & vbCrLf

        strLog = strLog & PrintManagementObject(e)
        RaiseLoggedEvent(strLog, LOG_TYPE.WARNING)
    End Sub

    ''' <summary>
    ''' In OpenAccess mode it detaches the four watcher handlers, stops the subscription thread,
    ''' stops queue reception and signs out both the watcher and the OpenAccess session. Otherwise
    ''' it stops each WMI watcher and sets it to Nothing, so the null checks skip it on a repeated
    ''' call.
    ''' </summary>
    Public Overrides Sub StopWatchingTables()
        RaiseLoggedEvent("OnGuard Manager stopping watching tables : " & Now.ToLongTimeString, LOG_TYPE.VERBOSE)
        If m_bUseOpenAccess Then
            m_bCancelSync = True
            'StopGetSubscriptionThread.
            If Me.m_cOpenAccessWatcher IsNot Nothing Then
                ' Once these handlers are removed, events raised while the thread shuts down no
                ' longer reach InsertOASoftwareEvent or AddLoggedEvent.
                RemoveHandler Me.m_cOpenAccessWatcher.HardwareEventReceived, AddressOf InsertOASoftwareEvent
                RemoveHandler Me.m_cOpenAccessWatcher.CardholderEventReceived, AddressOf InsertOASoftwareEvent
                RemoveHandler Me.m_cOpenAccessWatcher.BadgeEventReceived, AddressOf InsertOASoftwareEvent
                RemoveHandler Me.m_cOpenAccessWatcher.WebEventErrorReceived, AddressOf AddLoggedEvent

                Me.m_cOpenAccessWatcher.StopGetSubscriptionThread()
            End If

            'StopReceiveEvents.
            StopReceivinOpenAccessEvents()

            'Signout.
            If Me.m_cOpenAccess IsNot Nothing Then
                m_cOpenAccess.SignOut()
            End If
        Else
            If m_oBadgeWatcher IsNot Nothing Then
                m_oBadgeWatcher.StopWatching()
                m_oBadgeWatcher = Nothing
            End If
            If m_oActivityWatcher IsNot Nothing Then
                m_oActivityWatcher.StopWatching()
                m_oActivityWatcher = Nothing
            End If
            If m_oUserWatcher IsNot Nothing Then
                m_oUserWatcher.StopWatching()
                m_oUserWatcher = Nothing
            End If
        End If

        ' The base teardown always runs last, after the mode-specific sources are closed.
        MyBase.StopWatchingTables()
    End Sub

    ''' <summary>
    ''' Does nothing when no watcher exists. Otherwise it stops queue reception before signing the
    ''' watcher out.
    ''' </summary>
    Protected Sub StopReceivinOpenAccessEvents()
        If Not m_cOpenAccessWatcher Is Nothing Then
            m_cOpenAccessWatcher.StopReceiveEvents() 'Stop listening to Message Queue.
            m_cOpenAccessWatcher.SignOut()
        End If
    End Sub


    ''' <summary>
    ''' Returns an empty string when sData is empty. In Visual Basic, Nothing compares equal to "",
    ''' so a null sData also gives "" and is never deserialized.
    ''' </summary>
    Protected Overrides Function GetDeserializedObjectEventText(sData As String) As String
        Dim strLog As String = ""

        If sData <> "" Then
            strLog = PrintManagementObject(DeserializeSoftwareEventObject(sData))
        End If

        Return strLog
    End Function


    ''' <summary>
    ''' obj must be a serialized event string. The deserialized object supplies the payload, the
    ''' list type and the remove flag to ProcessSoftwareEvent, which appends to lst and provides the
    ''' result.
    ''' </summary>
    Public Overrides Function ProcessMessageQueueSoftwareEventList(obj As Object, ByRef lst As List(Of BaseData), conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim oEvent As OnGuardDataManager.OnguardMSMQEvent
        oEvent = DeserializeSoftwareEventObject(CStr(obj))
        Return ProcessSoftwareEvent(oEvent.o, oEvent.lType, lst, oEvent.bRemoveEvent, sErr)
    End Function

    ''' <summary>
    ''' Maps one event by list type, appends the mapped records to lBaseData and dispatches them. It
    ''' returns True unless an exception escapes, in which case sErr gets its message and the result
    ''' is False. Errors caught inside the activity branch still end in True with nothing
    ''' dispatched.
    ''' </summary>
    Public Overrides Function ProcessSoftwareEvent(obj As Object, lType As modDataManagerEnums.LISTS, ByRef lBaseData As List(Of BaseData), bRemoveEvent As Boolean, ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False

        ' Collects the user ids of badge holders whose users row is marked deleted. After
        ' dispatch, these users are reloaded and raised as updated with deleted_at cleared.
        Dim lsticActiveBadges2Update As New List(Of Integer)
        Dim user As BaseData
        Dim lst As List(Of BaseData)

        Try
            user = Nothing
            lst = New List(Of BaseData)

            ' An unknown list type throws, and the outer Catch turns that into a False result with
            ' sErr set to "INVALID OBJECT".
            Select Case lType
                Case modDataManagerEnums.LISTS.ACTIVITIES
                    Dim conn As DbConnection = Nothing
                    Dim trans As DbTransaction = Nothing
                    ' The activity is mapped inside its own connection and transaction. If mapping
                    ' fails, the error is logged and user stays Nothing, so this event adds
                    ' nothing to lBaseData.
                    Try
                        conn = g_dbConn.CreateDbConnection()
                        conn.Open()
                        trans = conn.BeginTransaction()
                        user = OnGuardMapActivity(obj, Nothing, conn, trans)
                        trans.Commit()
                    Catch ex As Exception
                        RaiseLoggedEvent("Failed to map OnGuardActivity from AsyncWatcherEventArrived: " & ex.Message, LOG_TYPE.ERROR)
                    Finally
                        If Not trans Is Nothing Then
                            trans.Dispose()
                            trans = Nothing
                        End If
                        If Not conn Is Nothing Then
                            If conn.State <> ConnectionState.Closed Then
                                conn.Close()
                                conn.Dispose()
                            End If
                            conn = Nothing
                        End If
                    End Try

                ' In OpenAccess mode, an add or update maps the "new_" values and a removal maps
                ' the "old_" values. In WMI mode, the badge is mapped with no prefix and the last
                ' argument set to True.
                Case modDataManagerEnums.LISTS.BADGES

                    Dim oldBadgeID As String
                    Dim sRateInvalidText As String
                    'Handling Deletions.

                    If m_bUseOpenAccess Then 'OpenAccess Mapping.
                        If Not bRemoveEvent Then
                            user = OnGuardMapBadge(obj, Nothing, Nothing, Nothing, "new_", False)
                            ' Despite its name, this holds the user_id of the badge's holder, and
                            ' an empty value means the badge has no holder.
                            oldBadgeID = CType(user, BadgeData).user_id

                            If oldBadgeID <> "" Then
                                ' A non-empty deleted_at on the holder's users row queues that
                                ' holder for reactivation below.
                                If g_dbConn.GetFieldFromID(CType(user, BadgeData).user_id, "users", "deleted_at") <> "" Then
                                    lsticActiveBadges2Update.Add(CType(user, BadgeData).user_id)
                                End If
                            End If
                            ' The vehicle type is read from the new values so it can be tested
                            ' against m_lstVehicleTypeFilter, both here and in the vehicle branch.
                            Dim iVehicleType As Integer = obj("new_TYPE")
                            'Add in the ability to curb certain Vehicle Types, which Exist in the User/Vehicle Views.
                            '--------------------------------------------------------------------------------------------------
                            sRateInvalidText = ""
                            Dim jRoot As JObject = Nothing

                            ' When an override field is configured, the badge's cardholder is
                            ' fetched by the id in external_data_2 and the field's text is read.
                            ' Every path through the loop exits after the first item, so only one
                            ' cardholder counts. The text is copied to the badge's invalid only if
                            ' it is non-empty and the vehicle type is not filtered. Even when the
                            ' type is filtered, sRateInvalidText keeps the text for the vehicle
                            ' below.
                            If Not String.IsNullOrEmpty(m_sBadgeInvalidOverride) Then
                                Dim sWhere2 As String = String.Format("ID = {0}", CType(user, BadgeData).external_data_2)
                                Dim iCount2 As Integer = 0
                                jRoot = m_cOpenAccess.RequestInstances("Lnl_Cardholder", 1, -1, "", -1, sWhere2, bRet, sErr, "1.0")
                                If jRoot IsNot Nothing Then
                                    If Integer.TryParse(jRoot.SelectToken("count"), iCount2) Then
                                        Dim jItem As JArray = jRoot.SelectToken("item_list")
                                        If jItem IsNot Nothing Then
                                            If jItem.Count > 0 Then
                                                For Each jcardholder As JObject In jItem
                                                    Dim propertyValueMap As JObject = jcardholder.SelectToken("property_value_map")
                                                    sRateInvalidText = modGeneral.NullToString(propertyValueMap(m_sBadgeInvalidOverride), "")
                                                    If String.IsNullOrEmpty(sRateInvalidText) Then Exit For 'No Special Signal
                                                    If m_bEnableVehicleMappings Then
                                                        If m_lstVehicleTypeFilter IsNot Nothing Then
                                                            If m_lstVehicleTypeFilter.Contains(iVehicleType) Then Exit For
                                                        End If
                                                    End If
                                                    CType(user, BadgeData).invalid = sRateInvalidText
                                                    Exit For 'Advanced Invalid Button.
                                                Next

                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            '--------------------------------------------------------------------------------------------------
                            'Vehicle Setup. Mar2019
                            If m_bEnableVehicleMappings Then
                                ' Applies only when vehicle mappings are on and the filter is
                                ' non-empty and contains this badge's type. In that case the
                                ' vehicle found by prefix plus cardholder id replaces the badge
                                ' event. If no vehicle row is found, the badge continues as a
                                ' normal badge.
                                If m_lstVehicleTypeFilter IsNot Nothing Then
                                    If m_lstVehicleTypeFilter.Count > 0 Then

                                        If m_lstVehicleTypeFilter.Contains(iVehicleType) Then
                                            'THIS Badge-Event is Archiving a VEHICLE, so we can re-label the Event into an Add or Update, and purge it 
                                            'from Badging.

                                            Dim eParams As New List(Of DbParameter)
                                            eParams.Add(g_dbConn.NewDbParameter("external_id", DbType.String, Me.GetExternalIDPrefix() & CType(user, BadgeData).external_data_2))
                                            Dim dtV As DataTable = g_dbConn.GetDataTableBySQL("SELECT * FROM vehicles WHERE external_id = @external_id", eParams, Nothing, Nothing, sErr)
                                            If Not dtV Is Nothing Then
                                                If dtV.Rows.Count > 0 Then

                                                    Dim vUser As New VehicleData(dtV.Rows(0))

                                                    Dim bdBadge As BadgeData = CType(user, BadgeData)
                                                    Dim bIsSame = False
                                                    ' The vehicle is updated only when the badge number
                                                    ' equals the vehicle's tag or the badge has no
                                                    ' invalid text. For example, tag 100 with badge 200
                                                    ' marked invalid is skipped, but the badge event is
                                                    ' still dropped.
                                                    If bdBadge.badge_no = vUser.tag_no Then bIsSame = True
                                                    If String.IsNullOrEmpty(bdBadge.invalid) Then bIsSame = True
                                                    If bIsSame Then
                                                        'Map only some of the Properties that make  up the Person.
                                                        vUser.tag_no = CType(user, BadgeData).badge_no
                                                        vUser.invalid = CType(user, BadgeData).invalid

                                                        'Setting the VEHICLE invalid as well.
                                                        If Not String.IsNullOrEmpty(sRateInvalidText) Then vUser.invalid = sRateInvalidText

                                                        lst.Add(vUser) 'Add this Vehicle to the List of Objects to be written to Database.
                                                    End If
                                                    'NULL the Badge-Event. Leave the Vehicle to be Updated/Deleted as the only Entry here in Badging.
                                                    user = Nothing

                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            '--------------------------------------------------------------------------------------------------
                            If Not user Is Nothing Then
                                ' Custom access levels are recalculated only for a badge that has
                                ' a holder and no invalid text. Groups, UDFs and this badge's UDF
                                ' values are loaded on a second connection, assignments are
                                ' computed when the badge has UDF entries, and the result is
                                ' pushed through NORRELIXUpdateAssignmentsFromSE.
                                If m_bCustomAccessLevelsForSRS Then
                                    'This Badge-Event is a valid Assignment of a Badge to a Person.
                                    'The User should have an associated External_Id for the Badge. Regardless of whether or not the Badge is Active,Inactive(or Deleted).

                                    If Not String.IsNullOrEmpty(oldBadgeID) Then 'There is some User associated with this Badge.

                                        If String.IsNullOrEmpty(CType(user, BadgeData).invalid) Then

                                            Dim dictBadges As Dictionary(Of Integer, BadgeData) = New Dictionary(Of Integer, BadgeData)() 'VMS BadgeID => Badge
                                            Dim dictBadgeUDFs As Dictionary(Of Integer, Hashtable) = New Dictionary(Of Integer, Hashtable)() 'VMS BadgeID => HashTable of UDFId,Value
                                            Dim dbConn2 As DbConnection = g_dbConn.CreateDbConnection() 'Have to clone this working-connection.
                                            dbConn2.Open()

                                            Dim g As List(Of GroupData) = NORRELIXGetGroups(dbConn2, sErr, Nothing)
                                            If Not g Is Nothing Then
                                                Dim cCnt As Integer = g.Count
                                            End If
                                            Dim u As List(Of UDFData) = NORRELIXGetUDFs(dbConn2, sErr)

                                            'Build up the Structures that will hold the loaded-data.
                                            '-------------------------------------------------------
                                            NORRELIXGetBadgeUDFs(dictBadges, dictBadgeUDFs, dbConn2, sErr, CType(user, BadgeData))
                                            '-------------------------------------------------------

                                            '-------------------------------------------------------
                                            'Check for Access Levels. Newer Logic Branch.
                                            If (String.IsNullOrEmpty(CType(user, BadgeData).invalid)) Then 'Only if Badge is Valid.
                                                'This will add GROUP-Access from TimeLimits, TimeZones, as well Badge-Access Level data.
                                                If dictBadgeUDFs.ContainsKey(user.external_id) Then
                                                    NORRELIXGetAssignmentsForUserOrBadge(user, Nothing, g, user.external_id, u, dictBadgeUDFs(user.external_id))
                                                End If
                                            End If
                                            Dim lst2 As List(Of BaseData) = New List(Of BaseData)() From {user}
                                            ' The badge's UDF table is passed when one was loaded;
                                            ' otherwise Nothing is passed.
                                            NORRELIXUpdateAssignmentsFromSE(lst2, If(dictBadgeUDFs.ContainsKey(user.external_id), dictBadgeUDFs(user.external_id), Nothing), Nothing, g, u)
                                            '-------------------------------------------------------
                                            dbConn2.Close()
                                            dbConn2.Dispose()

                                        End If
                                    End If

                                End If
                            End If
                        Else
                            ' A removal maps the values as they were before the change.
                            user = OnGuardMapBadge(obj, Nothing, Nothing, Nothing, "old_", False)
                        End If
                    Else
                        user = OnGuardMapBadge(obj, Nothing, Nothing, Nothing, "", True)
                    End If
                Case modDataManagerEnums.LISTS.PICTURES
                    user = OnGuardMapPicture(obj)
                Case modDataManagerEnums.LISTS.USERS
                    ' In OpenAccess mode, a removal maps only the old values, without the UDF or
                    ' vehicle-type tables. Adds and updates first make sure the lookup tables are
                    ' loaded.
                    If m_bUseOpenAccess Then
                        If bRemoveEvent Then
                            lst = OnGuardOpenAccessMapUser(obj, Me.CompanyReference, WatchListField, VisitorIDField, VisitorCompanyField, "old_", False, m_bOnguardSyncEmail, m_bOnguardSyncPhoneNo, Nothing, Nothing, Nothing, Nothing)
                        Else
                            ' Each enabled custom field is loaded once from its lnl_ view into an
                            ' ID-to-Name table and cached in m_htGlobalUDFMappings. A failed load
                            ' is logged and not cached, so it is tried again on the next event.
                            If m_lstCustomFieldMappingEnabled.Count > 0 Then
                                For Each sKey As String In m_lstCustomFieldMappingEnabled
                                    If m_htGlobalUDFMappings.ContainsKey(sKey) = False Then
                                        Dim ht As Hashtable = New Hashtable()
                                        Dim lstResults = Nothing
                                        Dim sOAViewName = "lnl_" + sKey
                                        GetOpenAccessData(sOAViewName, True, lstResults, 1, m_iPageSize, "", -1, "", "1.0")
                                        If lstResults Is Nothing Then
                                            RaiseLoggedEvent("Failed to retrieve data for UDF Field Mapping " + sKey, LOG_TYPE.ERROR)
                                            Continue For
                                        End If

                                        For Each dr As DataRow In lstResults
                                            ' Hashtable.Add throws on a duplicate ID, which aborts
                                            ' the whole event through the outer Catch.
                                            ht.Add(dr("ID"), dr("Name"))
                                        Next
                                        m_htGlobalUDFMappings.Add(sKey, ht)


                                    End If

                                Next

                            End If
                            Dim htVehicleTypes As Hashtable = Nothing
                            If m_bEnableVehicleMappings Then
                                ' The vehicle-type lookup is rebuilt from the database for every
                                ' user event while vehicle mappings are enabled.
                                htVehicleTypes = GetTableMappingsIntoHashTable("vehicle_types", "external_id", False, Nothing, Nothing)
                            End If

                            Dim bInvalidMapped As Boolean = False

                            ' bInvalidMapped is True only when the override field's new value
                            ' differs from its old one, and a missing old key counts as empty. For
                            ' example, an old value of "" and a new value of "Suspended" gives
                            ' True.
                            If Not String.IsNullOrEmpty(m_sBadgeInvalidOverride) Then
                                Dim sOldValueInvalid As String = ""

                                If obj.ContainsKey("old_" + m_sBadgeInvalidOverride) Then
                                    sOldValueInvalid = modGeneral.NullToString(obj("old_" + m_sBadgeInvalidOverride), "")
                                End If
                                bInvalidMapped = Not modGeneral.NullToString(obj("new_" + m_sBadgeInvalidOverride), "").Equals(sOldValueInvalid)
                            End If

                            Dim sPersonId As String = modGeneral.NullToString(obj("new_ID"), "")
                            Dim bdBadgesByPersonID As Hashtable = Nothing
                            ' When the override changed, every badge of the person is fetched and
                            ' given a basic mapping. The reversed list is stored under the person
                            ' id so the user mapper can apply the change to those badges.
                            If (bInvalidMapped) Then
                                bdBadgesByPersonID = New Hashtable()
                                Dim lstBadge As List(Of BaseData) = New List(Of BaseData)

                                Dim sWhere2 As String = String.Format("PERSONID = {0}", sPersonId)
                                Dim iCount2 As Integer = 0
                                Dim jRoot As JObject = m_cOpenAccess.RequestInstances("Lnl_Badge", 1, -1, "", -1, sWhere2, bRet, sErr, "1.0")
                                ' If the count cannot be parsed or there are no items, an empty
                                ' badge list is still stored under the person id.
                                If Integer.TryParse(jRoot.SelectToken("count"), iCount2) Then
                                    Dim jItem As JArray = jRoot.SelectToken("item_list")
                                    If jItem IsNot Nothing Then
                                        If jItem.Count > 0 Then
                                            For Each jcardholder As JObject In jItem

                                                Dim propertyValueMap As JObject = jcardholder.SelectToken("property_value_map")
                                                Dim bd As BadgeData = OnGuardMapBadge(propertyValueMap, Nothing, Nothing, Nothing, "", False) 'Basic Mapping.
                                                If Not bd Is Nothing Then
                                                    lstBadge.Add(bd)
                                                End If
                                            Next

                                            lstBadge.Reverse() 'ORDER it DESC from VMS
                                        End If
                                    End If
                                End If

                                bdBadgesByPersonID(sPersonId) = lstBadge
                            End If

                            lst = OnGuardOpenAccessMapUser(obj, Me.CompanyReference, WatchListField, VisitorIDField, VisitorCompanyField, "new_", False, m_bOnguardSyncEmail, m_bOnguardSyncPhoneNo, m_htGlobalUDFMappings, htVehicleTypes, Nothing, bdBadgesByPersonID)

                            If bInvalidMapped AndAlso bdBadgesByPersonID.ContainsKey(sPersonId) Then
                                ' The person's badges are dispatched together with the user so
                                ' that their changed state is written as well.
                                lst.AddRange(bdBadgesByPersonID(sPersonId))
                            End If
                            Dim oUsrLst2 As List(Of BaseData)
                            Dim userBefore As BaseData = Nothing
                            ' The old values are mapped only to find the first UserData they
                            ' contain. That user becomes userBefore, the previous holder used by
                            ' the custom assignment update.
                            oUsrLst2 = OnGuardOpenAccessMapUser(obj, Me.CompanyReference, WatchListField, VisitorIDField, VisitorCompanyField, "old_", False, m_bOnguardSyncEmail, m_bOnguardSyncPhoneNo, m_htGlobalUDFMappings, htVehicleTypes, Nothing, Nothing)
                            If (Not oUsrLst2 Is Nothing) Then
                                If oUsrLst2.Count > 0 Then
                                    For Each oBD As BaseData In oUsrLst2
                                        If TypeOf oBD Is UserData Then
                                            userBefore = oBD
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If


                            'Custom Assignments for MQ Events only.
                            If Me.m_bCustomAccessLevelsForSRS Then 'OA ONLY!!!!
                                'Even if the Event (ADD/PUT) does NOT affect Assignments. We CALL this to ensure the Custom Tables be updated.
                                '--------------------------------------------------------------------------------------------------------------
                                'We pass in ourselves to obtain what Previous-User was assigned to a particular Badge.
                                bRet = NORRELIXUpdateAssignmentsFromSE(lst, Nothing, userBefore, Nothing, Nothing)
                                ' A failed assignment update is only logged. bRet is set to True
                                ' again at the end if nothing throws.
                                If Not bRet Then RaiseLoggedEvent("Error in custom assignment for access levels in software event: " & sErr, LOG_TYPE.ERROR)
                            End If


                        End If
                    Else
                        ' In WMI mode, a single user is mapped from the management object.
                        Dim oUser As UserData = OnGuardMapUser(obj, Me.CompanyReference, Me.WatchListField, Me.VisitorIDField, Me.VisitorCompanyField, m_bOnguardSyncEmail, m_bOnguardSyncPhoneNo)
                        lst = New List(Of BaseData)
                        lst.Add(oUser)

                    End If

                    ' Resolves company_id for each mapped user. For a visitor, when
                    ' VisitorCompanyField is set, the company is looked up by name from
                    ' external_data_2, and a result of -1 means none was found, so the record is
                    ' created or looked up. For anyone else, when CompanyReference is set, the
                    ' company is looked up by external_id.
                    For Each bd As BaseData In lst
                        If TypeOf bd Is UserData Then
                            Dim oUser As UserData = bd
                            If oUser.is_visitor Then
                                If Not VisitorCompanyField = "" Then 'We configured to look at a field other than CompanyRef for the Company got visitors. set the NAME
                                    If Not String.IsNullOrEmpty(oUser.external_data_2) Then
                                        oUser.company_id = g_dbConn.GetIDFromField(oUser.external_data_2, "companies", "name")
                                        If oUser.company_id = -1 Then
                                            'Lookup this NAME-> OR Create a new record from this Event.
                                            Dim iCompanyId As Integer = g_dbConn.CreateOrLookupTableRercordFromIDAndName(-1, oUser.external_data_2, "companies", , , , , sErr)
                                            oUser.company_id = iCompanyId
                                        End If
                                    End If
                                End If
                            Else
                                If Not Me.CompanyReference = "" Then
                                    If Not String.IsNullOrEmpty(oUser.external_data_2) Then
                                        oUser.company_id = g_dbConn.GetIDFromField(oUser.external_data_2, "companies", "external_id")
                                    End If
                                End If

                            End If
                            ' After the loop, user holds the last UserData in lst, and it is
                            ' appended again below next to its entry from lst.
                            user = CType(bd, UserData)
                        End If
                    Next

                Case Else
                    Throw New Exception("INVALID OBJECT")
            End Select
            ' The caller's list is extended rather than replaced: lst comes first, then user.
            If lst IsNot Nothing Then
                lBaseData.AddRange(lst)
            End If
            If user IsNot Nothing Then
                lBaseData.Add(user)
            End If

            If lBaseData.Count > 0 Then
                If m_bUseOpenAccess Then
                    ' OpenAccess hardware events go to the activity handler and removals go to
                    ' RemovedHandler. Everything else raises the message-queue change before
                    ' UpdatedHandler runs.
                    If obj("business_event_class") = "hardware_event" Then
                        EventWatcherActivityHandler(lBaseData)
                    ElseIf bRemoveEvent Then
                        RemovedHandler(lBaseData)
                    Else
                        RaiseMessageQueueDataChanged(lBaseData)
                        UpdatedHandler(lBaseData)
                    End If

                Else
                    ' In WMI mode, access events are recognised by their WMI class name instead of
                    ' a business event class.
                    If obj.ClassPath.ClassName = "Lnl_AccessEvent" Then
                        EventWatcherActivityHandler(lBaseData)
                    ElseIf bRemoveEvent Then
                        RemovedHandler(lBaseData)
                    Else
                        UpdatedHandler(lBaseData)
                    End If
                End If
            End If

            ' Builds an IN list from the queued ids; for example, ids 5 and 9 give "SELECT * FROM
            ' Users Where ID in (5,9)" once the trailing comma is removed. Each row is refilled
            ' with deleted_at cleared and raised as updated after the dispatch above.
            If lsticActiveBadges2Update.Count > 0 Then 'First Load any Users whose Status must be updated to ACTIVE.
                Dim lstUsr As List(Of BaseData) = New List(Of BaseData)
                Dim sSQL As New StringBuilder
                sSQL.Append("SELECT * FROM Users Where ID in (")
                For Each s As String In lsticActiveBadges2Update
                    sSQL.Append(s + ",")
                Next
                sSQL.Remove(sSQL.Length - 1, 1)
                sSQL.Append(")")

                Dim sFinalSQL As String = sSQL.ToString()
                Dim drc As DataRowCollection = g_dbConn.GetDataRowsBySQL(sFinalSQL, Nothing, Nothing)
                For Each dr As DataRow In drc
                    Dim u As New UserData()
                    u.Fill(dr)
                    u.deleted_at = Nothing
                    lstUsr.Add(u)
                Next

                If lstUsr.Count > 0 Then
                    RaiseUsersUpdated(lstUsr)
                End If
            End If


            ' Reached only when nothing threw, which overrides any False left in bRet by the
            ' OpenAccess requests or the assignment update.
            bRet = True ''It was successful
        Catch ex As Exception
            sErr = ex.Message
            bRet = False
        End Try
        ' With MSMQ enabled, the list is emptied after the handlers have used it, so the caller
        ' receives an empty list even on success.
        If m_bEnableMSMQ Then
            lBaseData.Clear()
        End If

        Return bRet
    End Function


End Class
