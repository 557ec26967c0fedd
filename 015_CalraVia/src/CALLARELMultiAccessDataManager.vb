Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports DataManagerBase.modDataManagerEnums
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Globalization
Imports System.Net.Http
Imports Microsoft.AspNetCore.SignalR.Client
Imports Microsoft.Extensions.Logging

Partial Public Class CALLARELMultiAccessDataManager
    Inherits DataManagerBase.cBaseDataManager
    Private m_API As CALLARELMultiAccessAPI = Nothing
    Private m_serverIP As String = "localhost"
    Private m_serverPort As Integer = 9443
    Private m_clientID As String = "YOUR_CLIENT_ID"
    Private m_clientSecret As String = "YOUR_CLIENT_SECRET"
    Private m_pageSize As Integer = 100
    Private m_accessToken As String = ""
    Private m_bUseHTTPS As Boolean = True
    Private m_bVerboseAPIData As Boolean = True
    'Signal R Stuff
    Private m_hubConnection As HubConnection = Nothing
    Private m_hubSubcription As IDisposable = Nothing

    'Delegate used in multiple functions for pagination. This is the function that actually sends the events
    Public Delegate Sub RaiseFunction(ByVal data As List(Of BaseData))
    'Delegates used in multiple functions for data mapping. This is the function that maps the dependent table object data to an object data
    Public Delegate Function MapFunction(ByVal obj As JObject) As BaseData
    Public Delegate Function MapFunctionWithDb(ByVal obj As JObject, ByVal conn As Common.DbConnection, ByVal trans As Common.DbTransaction) As BaseData
    'Delegate used in UpdateGenericDualTables to map two dependent tables like users/companies or timezones/timezone_intervals
    Public Delegate Function MapDualFunction(ByVal obj As JObject, ByRef bd1 As BaseData, ByRef bd2 As BaseData, ByRef sErr As String) As Boolean

    Public Overrides Function GetDataManagerType() As DATAMANAGER_TYPE
        'This must match the database type specifier for this interface in table "data_managers"
        Return DATAMANAGER_TYPE.CALLAREL_MULTIACCESS
    End Function

    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Dim sUrl As String = BuildBaseUrl()
        If m_API Is Nothing Then
            m_API = New CALLARELMultiAccessAPI(Me, sUrl, m_clientID, m_clientSecret, m_pageSize, m_bVerboseAPIData)
        Else
            If m_API.ServerIP <> sUrl Then
                m_API.SetServerIP(sUrl)
            End If
            m_API.SetClientID(m_clientID)
            m_API.SetClientSecret(m_clientSecret)
            m_API.SetPageSize(m_pageSize)
            m_API.SetVerboseAPIData(m_bVerboseAPIData)
        End If
        m_API.SetAccessToken(m_accessToken)
        Return m_API.GetStatus(sErr)
    End Function

    Public Sub SetAccessToken(ByVal sAccessToken As String)
        m_accessToken = sAccessToken
        RaiseTableStateChangedFromDataManager("access_token", Me.m_accessToken)
    End Sub

    Public Overrides Function ShowSettingsForm() As Windows.Forms.DialogResult
        Dim frmSettings As New frmCALLARELMultiAccessDataManager
        Return frmSettings.ShowCALLARELMultiAccessDataSetup(Me, m_htSettings, g_dbConn)
    End Function

    Public Overrides Sub SetSettings(ByVal ht As Hashtable, ByVal dbConn As cDb)
        MyBase.SetSettings(ht, dbConn)

        If m_htSettings.ContainsKey("server_ip") Then
            m_serverIP = m_htSettings("server_ip").ToString().TrimEnd("/"c) 'we will build the url in server port and rest of it
        End If

        If m_htSettings.ContainsKey("client_id") Then
            m_clientID = m_htSettings("client_id")
        End If
        If m_htSettings.ContainsKey("client_secret") Then
            m_clientSecret = m_htSettings("client_secret")
        End If
        If m_htSettings.ContainsKey("page_size") Then
            m_pageSize = NullToInteger((m_htSettings("page_size")), -1)
        End If
        If m_htSettings.ContainsKey("access_token") Then
            m_accessToken = m_htSettings("access_token")
        End If
        If m_htSettings.ContainsKey("server_port") Then
            m_serverPort = CInt(m_htSettings("server_port"))
        End If
        If m_htSettings.ContainsKey("use_https") Then
            m_bUseHTTPS = CBool(m_htSettings("use_https"))
        End If
        If m_htSettings.ContainsKey("verbose_api_data") Then
            m_bVerboseAPIData = CBool(m_htSettings("verbose_api_data"))
        End If

        m_API = New CALLARELMultiAccessAPI(Me, BuildBaseUrl)
        m_API.SetClientID(m_clientID)
        m_API.SetClientSecret(m_clientSecret)
        m_API.SetPageSize(m_pageSize)
        m_API.SetAccessToken(m_accessToken)
        m_API.SetVerboseAPIData(m_bVerboseAPIData)
    End Sub

    Private Function BuildBaseUrl() As String
        If m_serverIP = "https://mock-server.example" Then
            Return m_serverIP
        End If
        Dim sProtocol As String = If(m_bUseHTTPS, "https", "http") & "://"
        Return String.Format("{0}{1}:{2}", sProtocol, m_serverIP, m_serverPort)
    End Function

    Private Function buildSignalRUrl() As String
        Dim sURL As String = BuildBaseUrl()
        Return String.Format("{0}{1}", sURL, "/CALLARELApi/api/messages/xpehub")
    End Function

    Private Sub OnSignalRDataReceived(jsonData As String)
        'Endpoint received %jsondata which contains a serialised JSon data model "SCSMAEventData"
        'This must be deserialised and the SoftwareEvent handler triggered
        'The handler will do any filtering / processing of the software event
        Try
            If m_bVerboseAPIData Then
                RaiseLoggedEvent("Received SignalR Event: " + jsonData, Logging.LOG_TYPE.INFORMATION)
            End If

            Dim eventData As CALLARELMultiAccessObjects.SCSMAEventData = JsonConvert.DeserializeObject(Of CALLARELMultiAccessObjects.SCSMAEventData)(jsonData)
            SoftwareEventHandler(eventData, Nothing)
        Catch ex As Exception
            RaiseLoggedEvent("Failed to process SignalR data: " + GetExceptionText(ex), Logging.LOG_TYPE.ERROR)
        End Try
    End Sub
    Private Function ServiceCertificateCallback(message, cert, chain, errors)
        ' Accept the server certificate only when the platform's check finds no fault in it
        Return errors = System.Net.Security.SslPolicyErrors.None
    End Function

    Private Function GetHttpHandlerFactory(handler)
        Dim c = TryCast(handler, System.Net.Http.HttpClientHandler)
        If c IsNot Nothing Then
            ' Setting ServerCertificateCustomValidationCallback
            c.ServerCertificateCustomValidationCallback = AddressOf ServiceCertificateCallback

            ' Setting Tls1.2
            c.SslProtocols = System.Security.Authentication.SslProtocols.Tls Or System.Security.Authentication.SslProtocols.Tls12
        End If
        Return handler
    End Function

    Private Sub RegisterSignalRSubscription()
        m_hubSubcription = m_hubConnection.On(Of String)("RalvariaEvents", AddressOf OnSignalRDataReceived)
    End Sub

    Private Sub UnregisterSignalRSubscription()
        If Not m_hubSubcription Is Nothing Then
            m_hubSubcription.Dispose()
            m_hubSubcription = Nothing
        End If
    End Sub

    Public Overrides Sub StartWatchingTables()
        MyBase.StartWatchingTables()
        'activate start the signal R connection here
        StartSignalRHub()
    End Sub

    Public Overrides Sub StopWatchingTables()
        'disable signal R connection if enabled
        StopSignalRHub()
        MyBase.StopWatchingTables()
    End Sub

    Public Overrides Function ProcessMessageQueueSoftwareEventList(ByVal obj As Object, ByRef lst As List(Of BaseData), ByVal conn As Common.DbConnection, ByVal trans As Common.DbTransaction, ByRef sErr As String) As Boolean
        'Deserialize the software event object, and return the lst for deletion
        'Modifications or Insertions can be done here if SOFTWARE_EVENTS are queued specifically for that purpose

        Dim res As Boolean = False
        Try
            Dim swEvent As CALLARELMultiAccessObjects.SCSMAEvent = DeserializeSoftwareEventObject(obj)
            res = ProcessSCSMASoftwareEvent(swEvent.data, swEvent.e, lst, conn, trans, sErr)
        Catch ex As Exception
            sErr = "Exception in ProcessMessageQueueSoftwareEventList: " & GetExceptionText(ex)
            res = False
        End Try

        If Not res Then
            RaiseLoggedEvent("Error in ProcessMessageQueueSoftwareEventList: " & sErr, Logging.LOG_TYPE.ERROR)
        End If

        Return res
    End Function

    Private Sub SoftwareEventHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        'Software events come in from the SignalR Event received as a SCSMAEventData object in the sender
        'We can decide a software event can be
        '1. enqueued to be processed by the message queue processor (EnableMSMQ = true)
        '2. Skipped as being not of interested
        '3. Processed immediately as a table update object 
        'WE can insert, modify or delete generic table data using the MAP functions AND the RaiseTableUpdated routine
        If sender IsNot Nothing AndAlso TypeOf (sender) Is CALLARELMultiAccessObjects.SCSMAEventData Then
            Dim swEvent As CALLARELMultiAccessObjects.SCSMAEventData = CType(sender, CALLARELMultiAccessObjects.SCSMAEventData)
            If m_bEnableMSMQ Then
                'Enqueue the Events to be processed in the Message Queue
                'If MessageQueueing is enabled the events will be enqueued into a table to be processed on a separate thread
                RaiseLoggedEvent("SoftwareEventHandler Object: " + swEvent.Entity, Logging.LOG_TYPE.INFORMATION)

                Dim sErr As String = ""
                If InsertSoftwareEventObjectIntoMessageQueue(New CALLARELMultiAccessObjects.SCSMAEvent(sender, e), sErr, False) Then
                    RaiseLoggedEvent("Software Event Inserted for:" & swEvent.Entity, Logging.LOG_TYPE.INFORMATION)
                Else
                    RaiseLoggedEvent("Software Event Inserted Failed for:" & swEvent.Entity & vbCrLf & sErr, Logging.LOG_TYPE.ERROR)
                End If
            Else
                'Do immediate processing -- not recommended
                'Process the event (Raise an update or delete event directly)
                'Typically would be done from the XAL / message queue processor, and not generally from normal event reception
                Dim lst As New List(Of BaseData)
                Dim sErr As String = ""
                If ProcessSCSMASoftwareEvent(swEvent, e, lst, Nothing, Nothing, sErr) Then
                    Me.RaiseMessageQueueDataChanged(lst)
                End If
            End If
        End If
    End Sub

    'If any badges are invalid due to the user being not active or deleted, we need to make sure we also set that badge to be invalid
    'Returns false if an error occurs while querying for an existing badge
    Private Function UpdateUserBadgeStatus(ByVal user As UserData, ByVal conn As Common.DbConnection, ByVal trans As Common.DbTransaction, ByRef lstBadges As List(Of BaseData), ByRef sErr As String) As Boolean
        Dim result As Boolean = True
        Try
            Dim sExistingReason As String = NullToString(g_dbConn.GetFieldFromField(user.external_id, "users", "external_data", "", conn, trans, "external_id"))
            If sExistingReason = user.external_data Then
                'user status has not changed. No update to badges needed
                Return True
            End If

            'Get the badges for the user
            Dim dr As DataRowCollection = g_dbConn.GetDataRowsBySQL("
                  SELECT badges.* from badges
                  INNER join users on users.id=badges.user_id 
                  where badges.deleted_at IS NULL AND users.external_id='" & Replace(user.external_id, "'", "''") & "' ", conn, trans, sErr)
            If dr Is Nothing Then
                result = False
                sErr = "Failed to get existing badges for user: " & user.external_id & " with error: " & sErr
                Return False
            End If

            For Each row In dr
                Dim thebadge As New BadgeData(row)
                thebadge.invalid = user.external_data
                lstBadges.Add(thebadge) 'Save in the table
            Next

        Catch ex As Exception
            sErr = "Exception in UpdateUserBadgeStatus: " & GetExceptionText(ex)
            result = False
        End Try

        Return result
    End Function

    Private Function ProcessSoftwareEventCreateOrUpdate(ByVal data As CALLARELMultiAccessObjects.SCSMAEventData, ByVal lst As List(Of BaseData), conn As Common.DbConnection, trans As Common.DbTransaction, ByRef sErr As String) As Boolean
        Dim result As Boolean = False
        Dim objData As JObject = Nothing
        Dim mappedTable As BaseData = Nothing

        Try
            Select Case data.Entity
                Case "cardholder"
                    Dim lstUserIDs As New List(Of Integer)
                    If data.UserId Is Nothing Then
                        Return True ' No user ID, nothing to do
                    End If
                    lstUserIDs.Add(data.UserId)
                    'Get the data object for the user
                    result = m_API.GenericGetObjectByIDs(lstUserIDs, data.Entity, objData, sErr)
                    If result Then
                        If objData Is Nothing Then 'user was not found. Its an update with a deleted user.
                            'Send a deleted user to make sure there is something in the UI even if the user is deleted
                            mappedTable = New UserData
                            mappedTable.external_id = GetExternalIDPrefix() & data.UserId
                            mappedTable.deleted_at = DateTime.UtcNow
                        Else
                            Dim companyData As CompanyData = Nothing
                            result = MapUserAndCompanyData(objData, mappedTable, companyData, sErr)
                            If result AndAlso companyData IsNot Nothing Then
                                lst.Add(companyData)
                            End If
                        End If
                    End If
                    If result AndAlso data.EventType = "update" Then
                        'If the user is being updated, we need to make sure we also update the badges with the relevant status
                        result = UpdateUserBadgeStatus(mappedTable, conn, trans, lst, sErr)
                    End If
                Case "badge"
                    If data.BadgeId Is Nothing Then
                        Return True ' No badge ID, nothing to do
                    End If
                    Dim lstBadgeIDs As New List(Of Integer)
                    lstBadgeIDs.Add(data.BadgeId)
                    'Get the data object for the badge
                    result = m_API.GenericGetObjectByIDs(lstBadgeIDs, data.Entity, objData, sErr)
                    If Not result Then Exit Try
                    If objData Is Nothing Then 'badge does not exist. Weird but can happen.
                        'Send a deleted badge to make sure there is something in the UI even if the badge is deleted
                        mappedTable = New BadgeData
                        mappedTable.external_id = GetExternalIDPrefix() & data.BadgeId
                        mappedTable.deleted_at = DateTime.UtcNow
                    Else
                        mappedTable = MapBadgeData(objData, conn, trans, lst)
                    End If
                Case "badgeRule"
                    If data.BadgeId Is Nothing OrElse data.RuleId Is Nothing Then
                        Return True
                    End If
                    Dim idList As New List(Of Integer)
                    idList.Add(data.BadgeId)
                    idList.Add(data.RuleId)
                    result = m_API.GenericGetObjectByIDs(idList, data.Entity, objData, sErr)
                    If Not result Then Exit Try
                    mappedTable = MapGroupsUserData(objData, conn, trans, lst)
                Case Else
                    sErr = "Unknown entity: " & data.Entity
            End Select

            If result AndAlso mappedTable IsNot Nothing Then
                'Once the data is mapped to a business object make sure you add it to the list otherwise the caller will clear it
                'Once processed it will be passed onto any data handler modules and will be processed on separate threads
                lst.Add(mappedTable)
            End If
        Catch ex As Exception
            result = False
            sErr = "Exception in ProcessSoftwareEventCreateOrUpdate: " & GetExceptionText(ex)
        End Try
        Return result
    End Function

    Private Function ProcessSoftwareEventDeletion(ByVal data As CALLARELMultiAccessObjects.SCSMAEventData, ByVal lst As List(Of BaseData), conn As Common.DbConnection, trans As Common.DbTransaction, ByRef sErr As String) As Boolean
        Dim result As Boolean = True
        Try
            Select Case data.Entity
                Case "cardholder"
                    If data.UserId Is Nothing Then
                        Return True ' No user ID, nothing to do
                    End If
                    Dim delUser As New UserData
                    'Delete object types based on the BaseData.external_id
                    delUser.external_id = GetExternalIDPrefix() & data.UserId.ToString()
                    delUser.deleted_at = DateTime.UtcNow
                    lst.Add(delUser)
                Case "badge"
                    If data.BadgeId Is Nothing Then
                        Return True ' No badge ID, nothing to do
                    End If
                    Dim delBadge As New BadgeData
                    delBadge.external_id = GetExternalIDPrefix() & data.BadgeId.ToString()
                    delBadge.deleted_at = DateTime.UtcNow
                    lst.Add(delBadge)
                Case "badgeRule"
                    ' User deletion can remove a group user
                    ' We need the to treat the badgeRule deletion event as a groupUser deletion
                    ' To do so we need the userId, but we do not have the user id. however, we have the badge id
                    ' we can find out the userId from the badge id from the database
                    If data.BadgeId Is Nothing Then
                        Return True ' No user ID, nothing to do
                    End If
                    Dim userId As Integer = NullToInteger(g_dbConn.GetFieldFromField(GetExternalIDPrefix() & data.BadgeId, "badges", "user_id", "", conn, trans, "external_id"), -1)
                    If userId = -1 Then
                        sErr = "Unable to delete badgeRule since no user found with badge ID: " & data.BadgeId
                        Return False ' Cannot proceed without user ID
                    End If
                    Dim sUserExtId As String = g_dbConn.GetFieldFromID(userId, "users", "external_id", "", conn, Nothing)
                    If String.IsNullOrEmpty(sUserExtId) Then
                        'simple the user external id has already been deleted just ignore delete the group user
                        Return True ' No user external ID, nothing to do
                    End If
                    Dim delGUser As New GroupUserData
                    delGUser.external_id = $"{GetExternalIDPrefix()}{data.RuleId}_{RemoveDMPrefix(sUserExtId)}"
                    delGUser.deleted_at = DateTime.UtcNow
                    lst.Add(delGUser)
                Case Else
                    result = True
                    sErr = "Event recevied for unknown entity: " & data.Entity
            End Select
        Catch ex As Exception
            result = False
            sErr = "Exception in ProcessSoftwareEventDeletion: " & GetExceptionText(ex)
        End Try
        Return result
    End Function

    'Call this function to process software events from different sources: pulled directly from the signalR event or dequeued from the QueueTable
    'The data is of the CALLARELMultiAccessAPI type: SCSMAEventData object.
    'This function calls the appropriate Data MAP Function for tables to be updated (Mapfunction)
    'It then usually calls a TableUpdated event for generic tables to notify a table was updated
    'For generic tables deleted events can be raised if an entity is missing / deleted in the SignalR data
    Private Function ProcessSCSMASoftwareEvent(ByVal data As CALLARELMultiAccessObjects.SCSMAEventData, ByVal e As System.EventArgs, ByVal lst As List(Of BaseData), conn As Common.DbConnection, trans As Common.DbTransaction, ByRef sErr As String) As Boolean
        Dim result As Boolean = True
        Try
            'Log the event
            If m_bVerboseAPIData Then
                Dim sMsg As String = "Processing SignalR Event to " + data.EventType + " " + data.Entity
                '"cardholder", "badge", "badgeRule"
                Select Case data.Entity
                    Case "cardholder"
                        sMsg += " with id " & data.UserId
                    Case "badge"
                        sMsg += " with id " & data.BadgeId
                    Case "badgeRule"
                        sMsg += " with badge id " & data.BadgeId & " and rule id " & data.RuleId
                End Select
                RaiseLoggedEvent(sMsg, Logging.LOG_TYPE.INFORMATION)
            End If

            'Lets look at the event type
            'We need to determine the entity (user, group or read ) that was updaed in order to properly process the data
            'Typically we process the update data by using one of the map to functions to create a table object and push it for processing by data handlers
            Select Case data.EventType
                Case "delete"
                    result = ProcessSoftwareEventDeletion(data, lst, conn, trans, sErr)
                Case "create", "update"
                    'For updates get the object and see what kind of table object can be used.
                    'typical usage will reference MapXXTableData function (defined below) to use the API Object data to create a table object
                    result = ProcessSoftwareEventCreateOrUpdate(data, lst, conn, trans, sErr)
                Case Else
                    sErr = "Event Received with unknown event type / operation: " + data.EventType
                    result = True 'This is technically not an error
            End Select

            Return result
        Catch ex As Exception
            result = False
            sErr = "Exception in ProcessSCSMASoftwareEvent: " & GetExceptionText(ex)
        End Try
        Return result
    End Function

    Public Overrides Function AddActivity(ByVal obj As ActivityData, ByVal oSessionArgument As Object, ByRef sErr As String, Optional ByVal conn As System.Data.Common.DbConnection = Nothing, Optional ByVal trans As System.Data.Common.DbTransaction = Nothing) As modXPEModelDataTypes.ACTIVITY_RESULT
        'SEND THE ACTIVITY REQUEST
        Dim nActivityResult As modXPEModelDataTypes.ACTIVITY_RESULT
        obj.badge_id = NullToInteger(RemoveDMPrefix(g_dbConn.GetFieldFromID(obj.badge_id, "badges", "external_id", "", conn, trans)), -1)
        Dim door_id As Integer = NullToInteger(RemoveDMPrefix(g_dbConn.GetFieldFromID(obj.door_id, "doors", "external_id", "", conn, trans)), -1)
        Dim reader_id As Integer = -1
        'Get the readers for the door and use the one that is not the exit reader. either would do for the activity post ?
        Dim readerEntryId As Integer = NullToInteger(g_dbConn.GetFieldFromID(obj.door_id, "doors", "external_entry_reader_id", "", conn, trans), -1)
        If readerEntryId = -1 Then
            readerEntryId = NullToInteger(g_dbConn.GetFieldFromID(obj.door_id, "doors", "external_exit_reader_id", "", conn, trans), -1)
        End If

        reader_id = NullToInteger(RemoveDMPrefix(g_dbConn.GetFieldFromID(readerEntryId, "readers", "external_id", "", conn, trans)), -1)

        If door_id <> -1 Then
            obj.door_id = door_id
        Else
            Dim sDoorName As String = g_dbConn.GetFieldFromID(obj.door_id, "doors", "name", "", conn, trans)
            sErr = String.Format("Door {0} is not external to XPressEntry", sDoorName)
            Return modXPEModelDataTypes.ACTIVITY_RESULT.ACT_RESULT_FAILED
        End If

        If reader_id <> -1 Then
            obj.reader_id = reader_id
        Else
            Dim sReaderName As String = g_dbConn.GetFieldFromID(obj.reader_id, "readers", "name", "", conn, trans)
            sErr = String.Format("Reader {0} is not external to XPressEntry", sReaderName)
            Return modXPEModelDataTypes.ACTIVITY_RESULT.ACT_RESULT_FAILED
        End If

        nActivityResult = m_API.AddActivity(obj, sErr)
        If nActivityResult <> modXPEModelDataTypes.ACTIVITY_RESULT.ACT_RESULT_SUCCESS Then
            'Send reason if available for the failure in the sErr variable
            RaiseLoggedEvent("Error sending activity: " + sErr, Logging.LOG_TYPE.ERROR)
        End If
        Return nActivityResult

    End Function

    Public Overrides Function UpdateActivities(ByVal sender As Object) As Boolean
        Return MyBase.UpdateActivities(sender)
        'Alternatively, UCP can use the APPLICATION MODE signals and pull activities from the event controller
        'This is better done using a separate thread in the Event Controller if the mode has entered APPLICATION_MODE
    End Function

    Public Overrides Function UpdateOccupancy(ByVal sender As Object) As Boolean
        Return MyBase.UpdateOccupancy(sender)
        'Alternatively, UCP can use the APPLICATION MODE signals to Process Occupancy using SignalR based events or on a periodic interval in the event controller itself
        'This is better done using a separate thread in the Event Controller if the mode has entered APPLICATION_MODE

    End Function

    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean

        Dim res As Boolean = False
        Dim sErr As String = ""

        'By default, we update the generic zones, readers, doors then timezones and groups (+ groupreaders, groupzones and accessrules)
        res = UpdateGenericTable("zones", AddressOf RaiseZonesUpdated, AddressOf RaiseZonesRemoved, sErr, Nothing, AddressOf MapZoneData)
        If res Then
            res = UpdateGenericTable("readers", AddressOf RaiseReadersUpdated, AddressOf RaiseReadersRemoved, sErr, AddressOf MapReaderData)
        End If
        If res Then
            res = UpdateGenericTable("doors", AddressOf RaiseDoorsUpdated, AddressOf RaiseDoorsRemoved, sErr, AddressOf MapDoorData)
        End If

        If res Then
            res = UpdateGenericDualTables("timezones", "timezone_intervals", AddressOf RaiseTimezonesUpdated, AddressOf RaiseTimezoneIntervalsUpdated, AddressOf RaiseTimezonesRemoved, AddressOf RaiseTimezoneIntervalsRemoved, AddressOf MapTimezoneAndIntervalData, sErr)
        End If

        If res Then
            res = UpdateGroupsAndPermissions(sErr)
        End If

        If Not res Then
            RaiseLoggedEvent("Error In Partial Update: " & sErr, Logging.LOG_TYPE.ERROR)
        End If

        Return res
    End Function

    Public Overrides Function UpdateTables(ByVal sender As Object) As Boolean
        'This function should update all tables that change frequently.
        'This may include:
        'Zones
        'Users
        'Companies
        'Readers
        'Doors
        'Badges
        'Groups, Group Zones, Group Readers
        Dim res As Boolean = False
        Dim sErr As String = ""
        'By default, we update the generic zones, readers, doors then timezones and groups (+ groupreaders, groupzones and accessrules)
        res = UpdatePartialTables(sender)

        If res Then
            'Then we update the user / company, badge and permissions
            res = UpdateGenericDualTables("users", "companies", AddressOf RaiseUsersUpdated, AddressOf RaiseCompaniesUpdated, AddressOf RaiseUsersRemoved, AddressOf RaiseCompaniesRemoved, AddressOf MapUserAndCompanyData, sErr)
            'We update badges right after the user is updated because we need to know the date ranges of users to define badge status.
        End If

        If res Then
            res = UpdateGenericTable("badges", AddressOf RaiseBadgesUpdated, AddressOf RaiseBadgesRemoved, sErr, Function(obj, conn, trans) MapBadgeData(obj, conn, trans, Nothing))
        End If
        If res Then
            res = HandleDuplicateBadges(sErr)
        End If
        If res Then
            res = UpdateGenericTable("groups_users", AddressOf RaiseGroupsUsersUpdated, AddressOf RaiseGroupsUsersRemoved, sErr, Function(obj, conn, trans) MapGroupsUserData(obj, conn, trans, Nothing))
        End If

        If Not res Then
            RaiseLoggedEvent("Error In Full Update: " & sErr, Logging.LOG_TYPE.ERROR)
        End If

        Return res
    End Function

    'This updates only the selected table for a custom table sync method
    Public Overrides Function UpdateSingleTable(ByVal sender As Object, ByVal listName As LISTS, ByVal bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean
        Dim res As Boolean = True

        Try
            'The PUBLIC Update Tables function does not have a listName object to decide what to update.
            'Instead, use this method if a custom sync needs to be designed.
            'The UpdateTables function sends the retrieved data to the raise event. Eventually when complete all data is updated 
            'A separate sender module could call the UpdateSingleTable only to do a table specific sync on a different form
            'This is a complex implementation -- it delegates responsibility of what to sync to external GUI or info to raiseEvents
            Select Case listName
                Case LISTS.users, LISTS.companies
                    If res Then
                        res = UpdateGenericDualTables("users", "companies", AddressOf RaiseUsersUpdated, AddressOf RaiseCompaniesUpdated, AddressOf RaiseUsersRemoved, AddressOf RaiseCompaniesRemoved, AddressOf MapUserAndCompanyData, sErr)
                    End If
                Case LISTS.badges
                    If res Then
                        res = UpdateGenericTable("badges", AddressOf RaiseBadgesUpdated, AddressOf RaiseBadgesRemoved, sErr, Function(obj, conn, trans) MapBadgeData(obj, conn, trans, Nothing))
                    End If
                    If res Then
                        res = HandleDuplicateBadges(sErr)
                    End If
                Case LISTS.groups_users
                    If res Then
                        res = UpdateGenericTable("groups_users", AddressOf RaiseGroupsUsersUpdated, AddressOf RaiseGroupsUsersRemoved, sErr, Function(obj, conn, trans) MapGroupsUserData(obj, conn, trans, Nothing))
                    End If
                Case LISTS.zones
                    res = UpdateGenericTable("zones", AddressOf RaiseZonesUpdated, AddressOf RaiseZonesRemoved, sErr, Nothing, AddressOf MapZoneData)
                Case LISTS.readers
                    If res Then
                        res = UpdateGenericTable("readers", AddressOf RaiseReadersUpdated, AddressOf RaiseReadersRemoved, sErr, AddressOf MapReaderData)
                    End If
                Case LISTS.doors
                    If res Then
                        res = UpdateGenericTable("doors", AddressOf RaiseDoorsUpdated, AddressOf RaiseDoorsRemoved, sErr, AddressOf MapDoorData)
                    End If
                Case LISTS.timezones, LISTS.timezone_intervals
                    If res Then
                        res = UpdateGenericDualTables("timezones", "timezone_intervals", AddressOf RaiseTimezonesUpdated, AddressOf RaiseTimezoneIntervalsUpdated, AddressOf RaiseTimezonesRemoved, AddressOf RaiseTimezoneIntervalsRemoved, AddressOf MapTimezoneAndIntervalData, sErr)
                    End If
                Case LISTS.groups, LISTS.groups_readers, LISTS.groups_zones
                    If res Then
                        res = UpdateGroupsAndPermissions(sErr)
                    End If
                Case Else
                    sErr = String.Format("Custom sync Not supported for table {0}", listName)
                    res = False
            End Select
        Catch ex As Exception
            res = False
            sErr = "Exception in Custom Sync: " & GetExceptionText(ex)
        Finally
            If Not String.IsNullOrEmpty(sErr) Then
                res = False
            End If
        End Try

        Return res
    End Function

    'Returns true if successful update even if no records are found
    Private Function UpdateGenericTable(ByVal sTable As String, ByVal updateFunction As RaiseFunction, ByVal removeFunction As RaiseFunction, ByRef sErr As String, Optional dbMapFunc As MapFunctionWithDb = Nothing, Optional mapFunc As MapFunction = Nothing) As Boolean
        'This function should only be used to update a TABLE WITH NO DEPENDENCIES
        'If the update table has dependencies on other app tables like groups, users, companies, badges, zones, readers
        'this will need to be done using a custom data manager module or UI implementation

        Dim bSuccess As Boolean = False
        Dim objData As New JArray
        Dim mappedData As New List(Of BaseData)
        Dim updatedTable As New List(Of BaseData)
        Dim deletedData As New List(Of BaseData)
        Dim conn As Common.DbConnection = Nothing
        Dim trans As Common.DbTransaction = Nothing
        Dim useDB As Boolean = (dbMapFunc IsNot Nothing)
        Dim pageInfo As New CALLARELMultiAccessObjects.SCSMAPageInfo
        sErr = ""

        Try
            Do
                bSuccess = m_API.GetObjectData(sTable, pageInfo, sErr, objData)
                If Not bSuccess OrElse objData Is Nothing OrElse objData.Count <= 0 Then
                    'false means an error while false can also means no more data, true without data means there is no more data or the access token is invalid
                    Exit Do
                Else
                    'Map the Data and send it via the raise event
                    If useDB Then
                        conn = g_dbConn.CreateDbConnection(sErr)
                        conn.Open()
                    End If
                    For Each jData In objData
                        Dim mappedDataObject As BaseData = If(useDB, dbMapFunc.Invoke(jData, conn, trans), mapFunc.Invoke(jData))
                        If mappedDataObject IsNot Nothing Then
                            mappedData.Add(mappedDataObject)
                        End If
                    Next

                    'Update the table with the data
                    If mappedData.Count > 0 Then
                        updateFunction.Invoke(mappedData)
                        updatedTable.AddRange(mappedData)
                        mappedData.Clear() 'allow for revolving buffer, send the update and recover the buffer size
                    End If

                    If pageInfo.CurrentPage * m_pageSize <= pageInfo.TotalRecordCount Then
                        RaiseLoggedEvent($"Pulled {pageInfo.CurrentPage * m_pageSize} / {pageInfo.TotalRecordCount} {sTable} records", Logging.LOG_TYPE.VERBOSE)
                    End If

                    pageInfo.CurrentPage += 1
                End If
            Loop While pageInfo IsNot Nothing AndAlso pageInfo.CurrentPage <= pageInfo.TotalPages

            'For generic tables send back records that were deleted in the update
            If bSuccess Then
                deletedData = GetDeletedRecords(sTable, updatedTable, True, Nothing)
            End If
            If deletedData.Count > 0 Then
                removeFunction.Invoke(deletedData)
            End If
            If trans IsNot Nothing Then trans.Commit()

        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            bSuccess = False
            sErr = If(String.IsNullOrEmpty(sErr), String.Format("Exception In update generic table {0} at page {1} {2} Exception: {3}", sTable, pageInfo.CurrentPage, vbCrLf, GetExceptionText(ex)), String.Format("Exception in update generic table ({0}) at page {1} {2} sErr: {3} Exception: {4}", sTable, pageInfo.CurrentPage, vbCrLf, sErr + vbCrLf, GetExceptionText(ex)))
        Finally
            If trans IsNot Nothing Then
                trans.Dispose()
                trans = Nothing
            End If

            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        Return bSuccess
    End Function

    'Returns true if successful update even if no records are found
    'A generic update to two dependent tables such as user/company, timezone/timezone_intervals
    Private Function UpdateGenericDualTables(ByVal sTable1 As String, ByVal sTable2 As String, ByVal ru1 As RaiseFunction, ByVal ru2 As RaiseFunction, ByVal rd1 As RaiseFunction, ByVal rd2 As RaiseFunction, ByVal mapDual As MapDualFunction, ByRef sErr As String) As Boolean
        'This function should only be used to update 2 TABLES WITH NO DEPENDENCIES TO OTHER TABLES
        'If the update table has dependencies on other app tables like groups, users, companies, badges, zones, readers
        'this will need to be done using a custom data manager module or UI implementation
        Dim bSuccess As Boolean = False
        Dim mappedData1 As New List(Of BaseData)
        Dim mappedData2 As New List(Of BaseData)
        Dim updatedTable1 As New List(Of BaseData)
        Dim updatedTable2 As New List(Of BaseData)
        Dim deletedData1 As New List(Of BaseData)
        Dim deletedData2 As New List(Of BaseData)
        Dim objData As New JArray
        Dim pageInfo As New CALLARELMultiAccessObjects.SCSMAPageInfo
        'Creating both objects from the same data
        Try
            Do
                bSuccess = m_API.GetObjectData(sTable1, pageInfo, sErr, objData)
                If Not bSuccess OrElse objData Is Nothing OrElse objData.Count <= 0 Then
                    'false means an error while false can also means no more data, true without data means there is no more data or the access token is invalid
                    Exit Do
                Else
                    'Map the Data and send it via the raise event
                    For Each jData In objData
                        Dim bd1 As BaseData = Nothing, bd2 As BaseData = Nothing
                        mapDual(jData, bd1, bd2, sErr)
                        If bd1 IsNot Nothing Then
                            mappedData1.Add(bd1)
                        End If
                        If bd2 IsNot Nothing Then
                            mappedData2.Add(bd2)
                        End If
                    Next

                    'Update the table with the data
                    If mappedData1.Count > 0 Then
                        ru1.Invoke(mappedData1)
                        updatedTable1.AddRange(mappedData1)
                        mappedData1.Clear() 'allow for revolving buffer, send the update and recover the buffer size
                    End If
                    If mappedData2.Count > 0 Then
                        ru2.Invoke(mappedData2)
                        updatedTable2.AddRange(mappedData2)
                        mappedData2.Clear()
                    End If

                    If pageInfo.CurrentPage * m_pageSize <= pageInfo.TotalRecordCount Then
                        RaiseLoggedEvent($"Pulled {pageInfo.CurrentPage * m_pageSize} / {pageInfo.TotalRecordCount} {sTable1} records", Logging.LOG_TYPE.VERBOSE)
                    End If
                    pageInfo.CurrentPage += 1
                End If
            Loop While pageInfo IsNot Nothing AndAlso pageInfo.CurrentPage <= pageInfo.TotalPages

            'For generic dual table update get the deleted data and remove it
            If bSuccess Then
                deletedData1 = GetDeletedRecords(sTable1, updatedTable1, True, Nothing)
                deletedData2 = GetDeletedRecords(sTable2, updatedTable2, True, Nothing)
            End If

            If deletedData1.Count > 0 Then
                rd1.Invoke(deletedData1)
            End If
            If deletedData2.Count > 0 Then
                rd2.Invoke(deletedData2)
            End If

        Catch ex As Exception
            bSuccess = False
            sErr = If(String.IsNullOrEmpty(sErr), String.Format("Exception In update generic table {0} and {1} at page {2} {3} Exception: {4}", sTable1, sTable2, pageInfo.CurrentPage, vbCrLf, GetExceptionText(ex)), String.Format("Exception in update generic table ({0} and {1}) at page {2} {3} sErr: {4} Exception: {5}", sTable1, sTable2, pageInfo.CurrentPage, vbCrLf, sErr + vbCrLf, GetExceptionText(ex)))
        End Try

        Return bSuccess
    End Function
    Private Function HandleDuplicateBadges(ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = False
        Dim dupBadgeNumbers As New List(Of String)
        Dim badges As New List(Of BadgeData)
        Dim deletedRecords As New List(Of BaseData)
        Dim sql As String = "SELECT * FROM badges WHERE badge_no IN ("
        Dim conn As Common.DbConnection = Nothing
        Dim trans As Common.DbTransaction = Nothing

        Try
            RaiseLoggedEvent("Deleting duplicate badges...", Logging.LOG_TYPE.VERBOSE)
            conn = g_dbConn.CreateDbConnection(sErr)
            conn.Open()
            Dim drBadges As DataRowCollection = g_dbConn.GetDataRowsBySQL("SELECT badge_no FROM badges where external_id is not null and deleted_at is null GROUP BY badge_no HAVING COUNT(*) > 1", conn, trans, sErr)
            If drBadges Is Nothing Then
                Return False
            ElseIf drBadges.Count = 0 Then
                Return True
            End If

            For Each drow As DataRow In drBadges
                Dim sBadgeNo As String = NullToString(drow.Item("badge_no"))
                If Not String.IsNullOrEmpty(sBadgeNo) Then
                    dupBadgeNumbers.Add(sBadgeNo)
                End If
                sql &= "'" & sBadgeNo.Replace("'", "''") & "',"
            Next

            sql = sql.TrimEnd(","c) & ")"

            Dim drDuplicateBadges As DataRowCollection = g_dbConn.GetDataRowsBySQL(sql, conn, trans, sErr)
            If drDuplicateBadges Is Nothing OrElse drDuplicateBadges.Count = 0 Then
                Return False
            End If

            For Each drow As DataRow In drDuplicateBadges
                badges.Add(New BadgeData(drow))
            Next

            For Each badgeNumber In dupBadgeNumbers
                Dim activeBadge As BadgeData = Nothing
                Dim dupBadges As List(Of BadgeData) = badges.Where(Function(badge) badge.badge_no = badgeNumber).ToList()

                activeBadge = dupBadges.Find(Function(x) x.invalid = "" OrElse x.invalid <> "Expired")

                If activeBadge Is Nothing Then
                    For Each badge In dupBadges
                        If activeBadge Is Nothing Then
                            activeBadge = badge
                        Else
                            If activeBadge.invalid = "Expired" Then
                                If badge.expiration_date > activeBadge.expiration_date Then
                                    activeBadge = badge
                                End If
                            End If
                        End If
                    Next
                End If

                dupBadges.Remove(activeBadge)
                deletedRecords.AddRange(dupBadges)
            Next

            RaiseBadgesRemoved(deletedRecords)
            bSuccess = True
        Catch ex As Exception
            bSuccess = False
            sErr = "Failed to delete duplicate badges: " & GetExceptionText(ex)
        Finally
            If trans IsNot Nothing Then
                trans.Dispose()
                trans = Nothing
            End If

            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        Return bSuccess
    End Function
    'Returns true if successful update even if no records are found
    Private Function UpdateGroupsAndPermissions(ByRef sErr As String) As Boolean

        Dim bSuccess As Boolean = False
        Dim updatedTable1 As New List(Of BaseData)
        Dim updatedTable2 As New List(Of BaseData)
        Dim updatedTable3 As New List(Of BaseData)

        Dim deletedRecords1 As New List(Of BaseData)
        Dim deletedRecords2 As New List(Of BaseData)
        Dim deletedRecords3 As New List(Of BaseData)

        Dim groups As New List(Of BaseData)
        Dim groupReaders As New List(Of BaseData)
        Dim groupZones As New List(Of BaseData)
        Dim objData As New JArray
        Dim pageInfo As New CALLARELMultiAccessObjects.SCSMAPageInfo
        Dim conn As Common.DbConnection = Nothing
        Dim trans As Common.DbTransaction = Nothing

        Try
            Do
                bSuccess = m_API.GetObjectData("groups", pageInfo, sErr, objData)
                If Not bSuccess OrElse objData Is Nothing OrElse objData.Count <= 0 Then
                    'false means an error while false can also means no more data, true without data means there is no more data or the access token is invalid
                    Exit Do
                Else
                    'Map the Data and send it via the raise event
                    conn = g_dbConn.CreateDbConnection(sErr)
                    conn.Open()
                    'We cannot read groups, readers and zones without reading access rules
                    'So we read the access rules, and upack the rules to generically update groups, group_readers and group_zones
                    For Each jData In objData
                        Dim groupData As GroupData = Nothing
                        MapGroupAndPermissionsData(jData, groupData, groupReaders, groupZones, conn, trans, sErr)
                        If groupData IsNot Nothing Then
                            groups.Add(groupData)
                        End If
                    Next

                    'Update the table with the data
                    If groups.Count > 0 Then
                        Me.RaiseGroupsUpdated(groups)
                        updatedTable1.AddRange(groups)
                        groups.Clear() 'allow for revolving buffer, send the update and recover the buffer size
                    End If
                    If groupReaders.Count > 0 Then
                        Me.RaiseGroupsReadersUpdated(groupReaders)
                        updatedTable2.AddRange(groupReaders)
                        groupReaders.Clear()
                    End If
                    If groupZones.Count > 0 Then
                        Me.RaiseGroupsZonesUpdated(groupZones)
                        updatedTable3.AddRange(groupZones)
                        groupZones.Clear()
                    End If

                    pageInfo.CurrentPage += 1
                End If
            Loop While pageInfo IsNot Nothing AndAlso pageInfo.CurrentPage <= pageInfo.TotalPages
            'For generic table update, get the deleted entries
            If bSuccess Then
                deletedRecords1 = GetDeletedRecords("groups", updatedTable1, True, Nothing)
                deletedRecords2 = GetDeletedRecords("groups_readers", updatedTable2, True, Nothing)
                deletedRecords3 = GetDeletedRecords("groups_zones", updatedTable3, True, Nothing)
            End If

            If deletedRecords1.Count > 0 Then
                Me.RaiseGroupsRemoved(deletedRecords1)
            End If
            If deletedRecords2.Count > 0 Then
                Me.RaiseGroupsReadersRemoved(deletedRecords2)
            End If
            If deletedRecords3.Count > 0 Then
                Me.RaiseGroupsZonesRemoved(deletedRecords3)
            End If

            If trans IsNot Nothing Then trans.Commit()

        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            bSuccess = False
            sErr = If(String.IsNullOrEmpty(sErr), "Exception in UpdateGroupsAndPermissions: " & GetExceptionText(ex), "Error in UpdateGroupsAndPermissions: " & sErr & vbCrLf & "Exception: " & GetExceptionText(ex))
        Finally
            If trans IsNot Nothing Then
                trans.Dispose()
                trans = Nothing
            End If

            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        Return bSuccess
    End Function


    'Map the data to a business object and send the updated data
    Private Function MapUserData(ByVal cardholder As CALLARELMultiAccessObjects.SCSMACardholder, ByRef ud As UserData, ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = True
        If cardholder Is Nothing Then
            ud = Nothing
            sErr = "Failed to map user: Cardholder is null"
            Return False
        End If
        Try
            ud = New UserData With {.external_id = GetExternalIDPrefix() & cardholder.Id,
                                    .external_data = cardholder.DisabledStatusMotivation,
                                    .first_name = cardholder.FirstName,
                                    .last_name = cardholder.LastName,
                                    .active = CBool(cardholder.ActiveStatus)}

        Catch ex As Exception
            ud = Nothing
            bSuccess = False
            sErr = "Exception In MapUserData: " & GetExceptionText(ex)
        End Try
        Return bSuccess
    End Function

    'Map the data to a business object and send the updated data
    Private Function MapUserAndCompanyData(ByVal objUser As JObject, ByRef ud As UserData, ByRef cd As CompanyData, ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = False
        If objUser Is Nothing Then Return False
        Dim cardholder As CALLARELMultiAccessObjects.SCSMACardholder = CType(objUser, JToken).ToObject(Of CALLARELMultiAccessObjects.SCSMACardholder)()
        Try

            bSuccess = MapUserData(cardholder, ud, sErr)

            If bSuccess Then
                If String.IsNullOrEmpty(cardholder.CompanyId) OrElse String.IsNullOrEmpty(cardholder.CompanyName) Then
                    Return bSuccess
                End If
            End If
            'When a Company ID is available, build the company and link the user to it
            cd = New CompanyData With {.external_id = GetExternalIDPrefix() & cardholder.CompanyId,
                                       .name = cardholder.CompanyName}
            cd.lstDependencies.Add(New BaseDataDependency With {.data = ud, .field_to_map = "company_id"})

        Catch ex As Exception
            bSuccess = False
            sErr = "Exception in MapUserAndCompanyData: " & GetExceptionText(ex)
        End Try
        Return bSuccess

    End Function

    'Map the data to a business object and send the updated data
    Private Function MapBadgeData(ByVal objBadge As JObject, ByVal conn As Common.DbConnection, ByVal trans As Common.DbTransaction, Optional ByRef currentLoopList As List(Of BaseData) = Nothing) As BaseData
        If objBadge Is Nothing Then Return Nothing

        Dim badge As CALLARELMultiAccessObjects.SCSMABadge = CType(objBadge, JToken).ToObject(Of CALLARELMultiAccessObjects.SCSMABadge)()
        'Map the UserId to the UserExternal Data
        Dim userExternal As String
        Dim bFound As Boolean
        bFound = False

        Dim badgeData = New BadgeData With {
            .external_id = GetExternalIDPrefix() & badge.Id,
            .external_data = badge.UserId,
            .badge_no = badge.BadgeNumber
        }
        If Not badge.StartDate Is Nothing Then
            Dim startdate As DateTimeOffset = System.DateTimeOffset.Parse(badge.StartDate)
            badgeData.activation_date = startdate.UtcDateTime
        End If
        If Not badge.EndDate Is Nothing Then
            Dim enddate As DateTimeOffset = System.DateTimeOffset.Parse(badge.EndDate)
            badgeData.expiration_date = enddate.UtcDateTime
        End If

        'set badge status
        userExternal = g_dbConn.GetFieldFromID(badgeData.user_id, "users", "external_data", "", conn, trans)
        If badge.Status = CALLARELMultiAccessObjects.SCSMAActiveStatus.Inactive Then
            badgeData.invalid = "DISABLED"
        Else
            If Not String.IsNullOrEmpty(userExternal) Then
                badgeData.invalid = userExternal
            Else
                If badgeData.activation_date.HasValue Then
                    If DateTime.UtcNow < badgeData.activation_date Then
                        badgeData.invalid = "Not Active Yet"
                        GoTo CONTINUE_HERE
                    End If
                End If
                If badgeData.expiration_date.HasValue Then
                    If DateTime.UtcNow >= badgeData.expiration_date Then
                        badgeData.invalid = "Expired"
                        GoTo CONTINUE_HERE
                    End If
                End If
                badgeData.invalid = ""
            End If
        End If

CONTINUE_HERE:
        If currentLoopList IsNot Nothing AndAlso currentLoopList.Count > 0 Then
            Dim objUser As UserData = currentLoopList.OfType(Of UserData).FirstOrDefault(Function(x)
                                                                                             Return x.external_id = GetExternalIDPrefix() & badge.UserId AndAlso String.IsNullOrEmpty(x.deleted_at)
                                                                                         End Function)

            If objUser IsNot Nothing Then
                bFound = True
                objUser.lstDependencies.Add(New BaseDataDependency With {.data = badgeData, .field_to_map = "user_id"})
                objUser.external_data_2 = If(String.IsNullOrEmpty(objUser.external_data_2), badge.Id, objUser.external_data_2 & "," & badge.Id)
            End If
        End If

        If bFound = False Then
            badgeData.user_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & badge.UserId, "users", "external_id", 1, False, conn, trans, False)
        End If

        Return badgeData
    End Function

    'Map the data to a business object and send the updated data
    Private Function MapZoneData(ByVal objZone As JObject) As BaseData
        If objZone Is Nothing Then Return Nothing
        Dim zone As CALLARELMultiAccessObjects.SCSMAZone = CType(objZone, JToken).ToObject(Of CALLARELMultiAccessObjects.SCSMAZone)()
        Return New ZoneData With {.external_id = GetExternalIDPrefix() & zone.Id, .name = zone.Name, .zone_outside = zone.IsOutsideZone}
    End Function

    'Map the data to a business object and send the updated data
    Private Function MapReaderData(ByVal objReader As JObject, ByVal conn As Common.DbConnection, ByVal trans As Common.DbTransaction) As BaseData
        If objReader Is Nothing Then Return Nothing
        Dim reader As CALLARELMultiAccessObjects.SCSMAReader = CType(objReader, JToken).ToObject(Of CALLARELMultiAccessObjects.SCSMAReader)()

        Dim readerData As New ReaderData
        readerData.external_id = reader.Id
        readerData.name = reader.Name ' Because we need to map the reader dependent on a door,we need to have a unique name for the reader
        readerData.external_data = reader.DoorId
        readerData.external_data_2 = reader.IsExitReader
        readerData.door_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & reader.DoorId, "doors", "external_id", 1, False, conn, trans, False)

        Return readerData
    End Function

    'Map the data to a business object and send the updated data
    Private Function MapDoorData(ByVal objDoor As JObject, ByVal conn As Common.DbConnection, ByVal trans As Common.DbTransaction) As BaseData
        If objDoor Is Nothing Then Return Nothing
        Dim doorData As DoorData = Nothing
        Dim door As CALLARELMultiAccessObjects.SCSMADoor
        Dim sErr As String
        Dim entry_reader_id As Integer = -1
        Dim exit_reader_id As Integer = -1
        Try
            door = CType(objDoor, JToken).ToObject(Of CALLARELMultiAccessObjects.SCSMADoor)()
            sErr = ""
            Dim drRecords As DataRowCollection = g_dbConn.GetDataRowsBySQL($"SELECT * FROM readers where external_data = '{door.Id}'", conn, trans, sErr)
            If drRecords IsNot Nothing AndAlso drRecords.Count > 0 Then
                For Each drReader As DataRow In drRecords
                    Dim objReader As New ReaderData(drReader)
                    If NullToBoolean(objReader.external_data_2) Then
                        exit_reader_id = objReader.id
                    Else
                        entry_reader_id = objReader.id
                    End If
                Next
            End If
            doorData = New DoorData With {.external_id = GetExternalIDPrefix() & door.Id,
                                          .name = door.Name,
                                          .external_entry_reader_id = entry_reader_id,
                                          .external_exit_reader_id = exit_reader_id,
                                          .zone_1_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & door.StartZoneId, "zones", "external_id", 1, False, conn, trans, False),
                                          .zone_2_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & door.EndZoneId, "zones", "external_id", 1, False, conn, trans, False)}

        Catch ex As Exception
            RaiseLoggedEvent("Exception in MapDoorData: " & GetExceptionText(ex), Logging.LOG_TYPE.ERROR)
            doorData = Nothing
        End Try

        Return doorData

    End Function

    'Map the data to a business object and send the updated data
    Private Function MapTimezoneAndIntervalData(ByVal objTimezone As JObject, ByRef tzd As TimezoneData, ByRef tzid As TimezoneIntervalData, ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = True
        If objTimezone Is Nothing Then Return False

        Dim tz As CALLARELMultiAccessObjects.SCSMATimezone = CType(objTimezone, JToken).ToObject(Of CALLARELMultiAccessObjects.SCSMATimezone)()
        Try
            tzd = New TimezoneData With {.external_id = GetExternalIDPrefix() & tz.Id,
                                         .name = tz.Name}

            tzid = New TimezoneIntervalData With {.external_id = GetExternalIDPrefix() & tz.Id, ' Timezone interval is the same external ID as the timezone
                                                  .start_time = Date.ParseExact(tz.StartTime, "HH:mm", CultureInfo.InvariantCulture),
                                                  .end_time = Date.ParseExact(tz.EndTime, "HH:mm", CultureInfo.InvariantCulture),
                                                  .monday = tz.Monday,
                                                  .tuesday = tz.Tuesday,
                                                  .wednesday = tz.Wednesday,
                                                  .thursday = tz.Thursday,
                                                  .friday = tz.Friday,
                                                  .saturday = tz.Saturday,
                                                  .sunday = tz.Sunday}
            tzd.lstDependencies.Add(New BaseDataDependency With {.data = tzid, .field_to_map = "timezone_id"})
        Catch ex As Exception
            bSuccess = False
            sErr = "Exception in MapTimezoneAndIntervalData: " & GetExceptionText(ex)
        End Try

        Return bSuccess
    End Function

    'Map the data to a business object and send the updated data
    Private Function MapGroupAndPermissionsData(ByVal objAccessRule As JObject, ByRef gd As GroupData, ByRef lstGroupsReaders As List(Of BaseData), ByRef lstGroupsZones As List(Of BaseData), ByVal conn As Common.DbConnection, ByVal trans As Common.DbTransaction, ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = True
        If objAccessRule Is Nothing Then Return False

        Dim ar As CALLARELMultiAccessObjects.SCSMAAccessRule = CType(objAccessRule, JToken).ToObject(Of CALLARELMultiAccessObjects.SCSMAAccessRule)()
        Try
            gd = New GroupData With {.external_id = GetExternalIDPrefix() & ar.Id,
                                   .name = ar.Name}

            For Each rule As CALLARELMultiAccessObjects.SCSMARule In ar.Rules
                Dim readerId As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & rule.ReaderId, "readers", "external_id", 1, False, conn, trans, False)
                Dim zoneId As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & rule.ZoneId, "zones", "external_id", 1, False, conn, trans, False)
                Dim timezoneId As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & rule.TimezoneId, "timezones", "external_id", 1, False, conn, trans, False)

                Dim gr As New GroupReaderData With {.external_id = GetExternalIDPrefix() & ar.Id & "_" & rule.ReaderId,
                                                    .reader_id = readerId,
                                                    .timezone_id = timezoneId}

                Dim gz As New GroupZoneData With {.external_id = GetExternalIDPrefix() & ar.Id & "_" & rule.ZoneId,
                                                  .zone_id = zoneId,
                                                  .timezone_id = timezoneId}

                gd.lstDependencies.Add(New BaseDataDependency With {.data = gr, .field_to_map = "group_id"})
                gd.lstDependencies.Add(New BaseDataDependency With {.data = gz, .field_to_map = "group_id"})

                lstGroupsReaders.Add(gr)
                lstGroupsZones.Add(gz)
            Next
        Catch ex As Exception
            bSuccess = False
            sErr = "Exception in MapGroupAndPermissionsData: " & GetExceptionText(ex)
        End Try

        Return bSuccess
    End Function

    'Map the data to a business object and send the updated data
    Private Function MapGroupsUserData(ByVal objGroupsUser As JObject, ByVal conn As Common.DbConnection, ByVal trans As Common.DbTransaction, Optional ByRef currentLoopList As List(Of BaseData) = Nothing) As BaseData
        If objGroupsUser Is Nothing Then Return Nothing
        Dim groupsUserData As GroupUserData = Nothing
        Dim userExtId As String = ""
        Dim bFound As Boolean = False
        Try
            Dim badgeRule As CALLARELMultiAccessObjects.SCSMABadgeRule = CType(objGroupsUser, JToken).ToObject(Of CALLARELMultiAccessObjects.SCSMABadgeRule)()
            Dim groupId As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & badgeRule.RuleId, "groups", "external_id", 1, False, conn, trans, False)
            groupsUserData = New GroupUserData With {.group_id = groupId}

            If currentLoopList IsNot Nothing AndAlso currentLoopList.Count > 0 Then
                Dim objBadge As BadgeData = currentLoopList.OfType(Of BadgeData).FirstOrDefault(Function(x)
                                                                                                    Return x.external_id = GetExternalIDPrefix() & badgeRule.BadgeId AndAlso String.IsNullOrEmpty(x.deleted_at)
                                                                                                End Function)
                If objBadge IsNot Nothing Then
                    Dim objUser As UserData = currentLoopList.OfType(Of UserData).FirstOrDefault(Function(x)
                                                                                                     Return String.IsNullOrEmpty(x.deleted_at) AndAlso Not String.IsNullOrEmpty(x.external_data_2) AndAlso x.external_data_2.Split(","c).Contains(CStr(badgeRule.BadgeId))
                                                                                                 End Function)
                    If objUser IsNot Nothing Then
                        bFound = True
                        objUser.lstDependencies.Add(New BaseDataDependency With {.data = groupsUserData, .field_to_map = "user_id"})
                        userExtId = objUser.external_id
                    End If
                End If
            End If

            If Not bFound Then
                'The user associated to the badge should already exist
                'We can determine the user DB ID by looking in the badge table for that value
                Dim userId As Integer = NullToInteger(g_dbConn.GetFieldFromField(GetExternalIDPrefix() & badgeRule.BadgeId, "badges", "user_id", "", conn, trans, "external_id"), -1)
                userExtId = g_dbConn.GetFieldFromID(userId, "users", "external_id", "", conn, trans)
                groupsUserData.user_id = userId
            End If
            groupsUserData.external_id = $"{GetExternalIDPrefix()}{badgeRule.RuleId}_{RemoveDMPrefix(userExtId)}"

            If Not badgeRule.StartDate Is Nothing Then
                Dim startdate As DateTimeOffset = DateTimeOffset.Parse(badgeRule.StartDate)
                groupsUserData.activation_date = startdate.UtcDateTime
            End If
            If Not badgeRule.EndDate Is Nothing Then
                Dim enddate As DateTimeOffset = DateTimeOffset.Parse(badgeRule.EndDate)
                groupsUserData.expiration_date = enddate.UtcDateTime
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Exception in MapGroupsUserData: " & GetExceptionText(ex), Logging.LOG_TYPE.ERROR)
            groupsUserData = Nothing
        End Try


        Return groupsUserData

    End Function

    ''' SignalR Methods
    Private Async Function HandleSignalRDisconnected(ex As Exception) As Task
        If Not ex Is Nothing Then
            RaiseLoggedEvent("SignalR connection disconnected with exception: " & GetExceptionText(ex), Logging.LOG_TYPE.ERROR)
        Else
            RaiseLoggedEvent("SignalR connection closed by server or client", Logging.LOG_TYPE.ERROR)
        End If

        Await DisposeSignalRConnection()

        RaiseLoggedEvent("Attempting to reconnect SignalR...", Logging.LOG_TYPE.ERROR)

        StartSignalRHub()
    End Function

    Private Async Function StartSignalRConnection() As Task
        Dim connBuilder As New HubConnectionBuilder
        Dim sURL As String = buildSignalRUrl()
        If m_bVerboseAPIData Then
            RaiseLoggedEvent("Connecting to signalr at URL: " + sURL, Logging.LOG_TYPE.INFORMATION)
        End If

        connBuilder.WithUrl(sURL, Sub(options)
                                      options.HttpMessageHandlerFactory = AddressOf GetHttpHandlerFactory
                                  End Sub)
        connBuilder.WithAutomaticReconnect()
        If m_bVerboseAPIData Then
            connBuilder.ConfigureLogging(Sub(logging)
                                             logging.SetMinimumLevel(LogLevel.Trace)
                                             logging.AddConsole()
                                         End Sub)
        End If
        m_hubConnection = connBuilder.Build()
        m_hubConnection.HandshakeTimeout = TimeSpan.FromSeconds(30)

        AddHandler m_hubConnection.Closed, AddressOf HandleSignalRDisconnected

        ' Attempt to start the connection
        While True
            Try
                Await m_hubConnection.StartAsync()
                Exit While
            Catch e As HttpRequestException
            End Try
            'Delay before next Cycle
            Await Task.Delay(5000)
        End While

        ' Only HttpRequestException is caught here; other failures propagate to the caller.
    End Function

    Private Async Function DisposeSignalRConnection() As Task
        Try
            RemoveHandler m_hubConnection.Closed, AddressOf HandleSignalRDisconnected
            UnregisterSignalRSubscription()
            If Not m_hubConnection Is Nothing Then
                Await m_hubConnection.DisposeAsync()
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Exception in Dispose SignalR Connection: " & GetExceptionText(ex), Logging.LOG_TYPE.ERROR)
        Finally
            m_hubSubcription = Nothing
            m_hubConnection = Nothing
        End Try
    End Function
    Private Async Sub StartSignalRHub()
        Try
            Await StartSignalRConnection()
            If m_hubConnection.State = HubConnectionState.Connected Then
                RegisterSignalRSubscription()
                RaiseLoggedEvent("Successfully started SignalR connection.", Logging.LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent("Failed to connect to SignalR Hub connection, will try automatic reconnect.", Logging.LOG_TYPE.ERROR)
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Failed to start signalr connection with exception: " & GetExceptionText(ex), Logging.LOG_TYPE.ERROR)
        End Try
    End Sub

    Private Async Sub StopSignalRHub()
        Try
            Await DisposeSignalRConnection()
        Catch ex As Exception
            RaiseLoggedEvent("Failed to stop SignalR Hub: " & GetExceptionText(ex), Logging.LOG_TYPE.ERROR)
        End Try
    End Sub

End Class
