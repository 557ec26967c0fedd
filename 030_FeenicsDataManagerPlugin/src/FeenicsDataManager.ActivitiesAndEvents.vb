' Turns access-control activities into events posted to a Feenics server, and turns Feenics change
' notifications received over MQTT into local user, badge, group and activity records. AddActivity
' resolves local door, reader, user and badge rows into Feenics keys and posts one event, mapping
' the outcome to an ACTIVITY_RESULT. StartWatchingTables starts the base table watching and an
' MQTT listener whose raw payloads go to getFeenicsEventData, which queues only recognised kinds.
' Queued payloads come back through ProcessMessageQueueSoftwareEventList or ProcessSoftwareEvent
' into ParseSingleEventRow, which decodes the double BSON wrapping and builds records from the
' event's Action and "_t" type list.
Imports DataManagerBase.modDataManagerEnums
Imports Feenics.Keep.WebApi.Wrapper
Imports Feenics.Keep.WebApi.Model
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports MongoDB.Bson
Imports MongoDB.Bson.Serialization
Imports System.Net
Imports FeenicsMQTT
Imports Nito.AsyncEx
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Models
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities
Imports DataManagerBase
Imports System.Data.Common

Partial Public Class FeenicsDataManager
    Inherits cBaseDataManager

#Region "Activity methods"

    ''' <summary>
    ''' Builds and posts one Feenics event for an activity. Missing or ambiguous rows give
    ''' FATAL_ERROR, a Nothing row set gives DB_FAILURE, post or connection failures give RETRY, and
    ''' any other exception gives FAILED.
    ''' </summary>
    Public Overrides Function AddActivity(obj As ActivityData, sender As Object, ByRef sErr As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As ACTIVITY_RESULT
        ' Starts as FAILED, which is the value alarm activities get back unchanged.
        Dim lRet As ACTIVITY_RESULT = ACTIVITY_RESULT.FAILED

        If TypeOf obj Is AlarmActivityData Then
            ' we cannot send alarm events to feenics
            Return lRet
        End If

        ' Checked before any query, so a zero or negative door never reaches the database.
        If obj.door_id <= 0 Then
            sErr = "Invalid Door ID:-1"
            Return ACTIVITY_RESULT.FATAL_ERROR
        End If

        Dim sReaderId As String
        Dim sReaderName As String
        Dim iFacilityCode As Integer
        Dim sUserName As String

        sReaderId = obj.reader_id
        sReaderName = obj.reader_name
        ' Despite the variable name, this holds badge_no, or -1 when null; it is sent as
        ' EncodedCardNumber and a value below 1 selects the "Card Not Found" reason.
        iFacilityCode = NullToInteger(obj.badge_no, -1)
        ' Only a default: once the user row is read, users.external_data replaces it.
        sUserName = NullToString(obj.user_name, "")

        Dim bIsMusterActivity As Boolean = False
        Dim sQ As String = ""
        Try

            bIsMusterActivity = TypeOf (obj) Is MusterActivityData

            ' For badge activities the reader is taken from the door row rather than from the
            ' activity, chosen by which zone the activity ended in.
            If TypeOf (obj) Is BadgeActivityData Then
                'need to get the door with specific workating that can send to Feenics Event Server
                sQ = "SELECT * FROM doors WHERE id=" & obj.door_id
                RaiseLoggedEvent("DB Query: " & sQ, LOG_TYPE.VERBOSE)

                ' A Nothing result is treated as a database failure, while zero or several rows
                ' mean the door id is unusable and the activity cannot be retried.
                Dim rows As System.Data.DataRowCollection = g_dbConn.GetDataRowsBySQL(sQ, conn, trans, "")
                If rows Is Nothing Then
                    Return ACTIVITY_RESULT.DB_FAILURE
                End If
                If rows.Count <> 1 Then
                    sErr = "Invalid Door ID:-1"
                    Return ACTIVITY_RESULT.FATAL_ERROR
                End If
                ' Example: zone_2_id 7 and zone_end_id 7 selects external_entry_reader_id; any
                ' other zone, including a null zone_2_id read as -1, selects
                ' external_exit_reader_id.
                If NullToInteger(rows(0)("zone_2_id"), -1) = obj.zone_end_id Then
                    'dealing with entrace door
                    sReaderId = NullToString(rows(0)("external_entry_reader_id"), "")
                Else
                    'else condition used for for both exit door and 
                    'whatever door direction configured is not configured on Feenics server for internal door location
                    sReaderId = NullToString(rows(0)("external_exit_reader_id"), "")
                End If
            ElseIf bIsMusterActivity Then
                ' Reads the muster reader configured on the activity's reader; a positive value
                ' replaces the reader id, otherwise the activity's own reader id is kept.
                Dim muster_reader_id As Integer = CType(g_dbConn.GetFieldFromDB("readers", "id = " & obj.reader_id, g_dbConn.ConnectionString, "external_muster_reader_id", Nothing, conn, trans), Integer)
                If muster_reader_id > 0 Then
                    sReaderId = muster_reader_id
                Else
                    sReaderId = obj.reader_id
                End If
            End If


            Dim sDisplayName As String
            sDisplayName = ""

            Dim eventTypeMoniker As New MonikerItem()
            ' Only two nicknames are produced, granted or denied; the finer denial reason travels
            ' separately in the event data.
            eventTypeMoniker.Namespace = "MercuryServiceEvents"
            If TypeOf (obj) Is BadgeActivityData Then
                If obj.entry_granted = True Then
                    eventTypeMoniker.Nickname = "mercury:granted"
                    sDisplayName = "Access Granted"
                Else
                    eventTypeMoniker.Nickname = "mercury:denied"
                    sDisplayName = "No Access"

                    Dim sNotes As String = NullToString(obj.notes, "")

                    ' Checks run in this order and the first match wins. Example: notes "badge
                    ' expired yesterday" uppercase to contain "EXPIRED" and give "Card Expired".
                    ' The note checks are reached only when both user_id and badge_no are at least
                    ' 1.
                    If obj.user_id < 1 Then
                        sDisplayName = "Card Not Found"
                    ElseIf iFacilityCode < 1 Then
                        sDisplayName = "Card Not Found"
                    ElseIf sNotes.ToUpper.Contains(("NOT ACTIVE YET")) Then
                        sDisplayName = "Access Point Locked"
                    ElseIf sNotes.ToUpper.Contains(("EXPIRED")) Then
                        sDisplayName = "Card Expired"
                    ElseIf sNotes.ToUpper.Contains(("DENY ANTIPASSBACK")) Then
                        sDisplayName = "APB Violation"
                    ElseIf sNotes.ToUpper.Contains(("INVALID FACILITY CODE")) Then
                        sDisplayName = "Invalid Facility Code"
                    ElseIf sNotes.ToUpper.Contains(("NOT AT THIS TIME")) Then
                        sDisplayName = "Wrong Time"
                    ElseIf sNotes.ToUpper.Contains("DISABLED") Then
                        sDisplayName = "No Access"
                    ElseIf sNotes.ToUpper.Contains("LOST") Then
                        sDisplayName = "Card Not Found"
                    ElseIf sNotes.ToUpper.Contains("INACTIVE") Then
                        sDisplayName = "Card Inactive"
                    Else
                        ' Unrecognised notes are sent verbatim as the reason, so an empty note
                        ' yields an empty reason.
                        sDisplayName = sNotes
                    End If
                End If
            Else
                ' Non-badge activities, muster included, only distinguish granted from denied.
                If obj.entry_granted = True Then
                    eventTypeMoniker.Nickname = "mercury:granted"
                    sDisplayName = "Access Granted"
                Else
                    eventTypeMoniker.Nickname = "mercury:denied"
                    sDisplayName = "Access Denied"
                End If
            End If

            ' A null external reader column on the door row becomes an empty string here and is
            ' rejected.
            If sReaderId = "" Then
                sErr = "Invalid activity data no reader attached to door"
                Return ACTIVITY_RESULT.FATAL_ERROR
            End If

            ' Required input ExternalID
            ' Ideally only ExternalID and EventTime is good

            Dim lReaderId As Long
            ' The chosen reader id must be the numeric id of a local readers row. Example: "12"
            ' parses and is looked up; "R12" fails and returns FATAL_ERROR.
            If Not Long.TryParse(sReaderId, lReaderId) Then
                sErr = "Invalid Reader ID:-1"
                Return ACTIVITY_RESULT.FATAL_ERROR
            End If

            sQ = "Select * from readers where id = " & lReaderId

            Dim rowsReaderInfo As System.Data.DataRowCollection = g_dbConn.GetDataRowsBySQL(sQ, conn, trans, "")
            If rowsReaderInfo Is Nothing Then
                Return ACTIVITY_RESULT.DB_FAILURE
            End If
            If rowsReaderInfo.Count <> 1 Then
                sErr = "Invalid Reader ID:-1"
                Return ACTIVITY_RESULT.FATAL_ERROR
            End If

            ' The reader's external_id, with the prefix removed by RemoveDMPrefix, is the Feenics
            ' reader key. The same row's external_data is used as the controller key, and its name
            ' serves as both common name and display name.
            Dim readerExternalId As String = RemoveDMPrefix(NullToString(rowsReaderInfo(0)("external_id"), ""))
            Dim readerCommonName As String = NullToString(rowsReaderInfo(0)("name"), "")
            Dim controllerExternalId As String = NullToString(rowsReaderInfo(0)("external_data"), "")
            Dim readerDisplayName As String = NullToString(rowsReaderInfo(0)("name"), "")
            Dim userExternalId As String = ""

            ' A user is required: without a positive user_id the activity is rejected as
            ' FATAL_ERROR and never posted.
            If obj.user_id > 0 Then
                sQ = "Select * from users where id = " & obj.user_id

                Dim rowsUserInfo As System.Data.DataRowCollection = g_dbConn.GetDataRowsBySQL(sQ, conn, trans, "")
                If rowsUserInfo Is Nothing Then
                    Return ACTIVITY_RESULT.DB_FAILURE
                End If
                If rowsUserInfo.Count <> 1 Then
                    sErr = "Invalid User ID:-1"
                    Return ACTIVITY_RESULT.FATAL_ERROR
                End If
                userExternalId = RemoveDMPrefix(NullToString(rowsUserInfo(0)("external_id"), ""))
                ' The name sent to Feenics comes from the user's external_data column, not from
                ' the activity's user_name.
                sUserName = NullToString(rowsUserInfo(0)("external_data"), "")
            Else
                sErr = "Could not find User ID:-1"
                Return ACTIVITY_RESULT.FATAL_ERROR
            End If

            Dim badgeFC As Integer = -1
            Dim badgeDataEx_1 As String = ""
            ' The badge is optional; without one the event carries facility code -1 and an empty
            ' display card number.
            If obj.badge_id > 0 Then
                sQ = "Select * from badges where id = " & obj.badge_id

                Dim rowsBadgeInfo As System.Data.DataRowCollection = g_dbConn.GetDataRowsBySQL(sQ, conn, trans, "")
                If rowsBadgeInfo Is Nothing Then
                    Return ACTIVITY_RESULT.DB_FAILURE
                End If
                If rowsBadgeInfo.Count <> 1 Then
                    sErr = "Invalid Badge ID:-1"
                    Return ACTIVITY_RESULT.FATAL_ERROR
                End If
                Dim badgeExternalId As String = NullToString(rowsBadgeInfo(0)("external_id"), "")
                badgeFC = NullToInteger(rowsBadgeInfo(0)("facility_code"), -1)
                badgeDataEx_1 = NullToString(rowsBadgeInfo(0)("external_data"), "")
            End If

            ' Round-trips the time through a fixed-format string, which keeps the clock value down
            ' to ticks, but the parsed Date no longer carries the original DateTimeKind.
            Dim timestamp As Date = CType(obj.timestamp.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF"), Date)

            ' Anonymous payload posted as the event body; FacilityCode comes from the badge row,
            ' while EncodedCardNumber carries the activity's badge_no value.
            Dim eventData = New With {.Reason = sDisplayName, .FacilityCode = badgeFC, .EncodedCardNumber = iFacilityCode, .DisplayCardNumber = badgeDataEx_1, .ReaderKey = readerExternalId, .Reader = readerCommonName, .PersonKey = userExternalId, .Person = sUserName}

            Dim readerInfo As New MercuryReaderInfo()
            readerInfo.Key = readerExternalId
            readerInfo.CommonName = readerCommonName

            Dim controllerData As New ControllerInfo()
            controllerData.Key = controllerExternalId

            Dim userInfo As New PersonInfo()
            userInfo.Key = userExternalId
            userInfo.CommonName = sUserName

            ' Posted with no fields set; nothing in this method fills it.
            Dim cardFormatData As New CardFormatInfo()

            Try
                ' Verbose dump of everything about to be posted, written only when m_bLogPostData
                ' is on.
                If m_bLogPostData Then
                    RaiseLoggedEvent("PostEventData. " & vbCrLf & vbCrLf &
                                     "EventData: " & eventData.ToString & vbCrLf &
                                     "eventTypeMoniker: " & eventTypeMoniker.ToString() & vbCrLf &
                                     "ControllderInfo: " & controllerData.ToString() & vbCrLf &
                                     "CardFormatInfo: " & cardFormatData.ToString() & vbCrLf &
                                     "ReaderInfo: " & readerInfo.ToString() & vbCrLf &
                                     "PersonInfo: " & userInfo.ToString() & vbCrLf &
                                     "ActivityDate: " & timestamp & vbCrLf, LOG_TYPE.VERBOSE)
                End If

                ' AsyncContext.Run blocks this synchronous method until PostEventData's task
                ' completes; True gives ACCEPTED and False is reported as a connection problem
                ' worth retrying.
                If AsyncContext.Run(Function() PostEventData(eventTypeMoniker, timestamp, eventData, readerInfo, cardFormatData, controllerData, userInfo)) = True Then
                    lRet = ACTIVITY_RESULT.ACCEPTED
                    RaiseLoggedEvent("Sending Activity Successfully Finished", LOG_TYPE.VERBOSE)
                Else
                    sErr = "Error - Can not connect to feenics server "
                    lRet = ACTIVITY_RESULT.RETRY
                End If

            Catch ex As FailedOutcomeException
                ' Both branches return RETRY; the HTTP status only chooses the wording of sErr,
                ' with server-side 500, 502 and 503 labelled as server errors.
                Select Case ex.HttpStatus.Value
                    Case HttpStatusCode.InternalServerError, HttpStatusCode.BadGateway, HttpStatusCode.ServiceUnavailable
                        sErr = ("Failed to send activity due to feenics server error: " & GetExceptionText(ex, 25))
                        lRet = ACTIVITY_RESULT.RETRY
                    Case Else
                        sErr = ("Failed to send activity due to bad request: " & GetExceptionText(ex, 25))
                        lRet = ACTIVITY_RESULT.RETRY
                End Select
            Catch ex As NullReferenceException
                ' A NullReferenceException during posting is reported as a connection failure and
                ' retried.
                sErr = "Error - Can not connect to feenics server " & GetExceptionText(ex, 25)
                lRet = ACTIVITY_RESULT.RETRY
            End Try
        Catch ex As Exception
            ' Reached for exceptions outside the inner Try, such as those thrown by the database
            ' lookups, and gives FAILED rather than RETRY.
            sErr = "Error on Feenics sending data : " & GetExceptionText(ex, 25)
            lRet = ACTIVITY_RESULT.FAILED
        End Try

        Return lRet
    End Function

#End Region

#Region "Event queue processing"

    ''' <summary>
    ''' Starts table watching plus the Feenics MQTT subscription, but only when activities or
    ''' occupancy are to be pulled and the server status check passes.
    ''' </summary>
    Public Overrides Sub StartWatchingTables()

        ' With neither pulling option enabled there is nothing to watch, so the base class is not
        ' started either.
        If (Not m_bActivitiesFromDM) AndAlso (Not m_bPullOccupancy) Then
            RaiseLoggedEvent("Feenics DM eeds to pull Occupancy or Activites to watch tables", LOG_TYPE.INFORMATION)
            Return
        End If
        Dim sLocStatusMsg As String = ""

        ' Only the boolean result matters here; the status text in sLocStatusMsg is not used.
        If Not GetStatus(sLocStatusMsg) Then
            RaiseLoggedEvent("Exiting StartWatchingTables", LOG_TYPE.INFORMATION)
            Return
        End If

        ' Set before the base class starts, so software events are already enabled when table
        ' watching begins.
        m_bSoftwareEventsEnabled = True
        ' Allow the base class to do what it needs to do
        MyBase.StartWatchingTables()

        ' A new listener is created on every call and its raw payloads are routed to
        ' getFeenicsEventData.
        m_MqttListener = New FeenicsXpeMqttListener()
        AddHandler m_MqttListener.incomingData, AddressOf getFeenicsEventData
        ' Subscribes using the shared client and the key of the current Feenics instance.
        m_MqttListener.startMqttConnectionAsync(m_client, m_currentInstance.Key)
    End Sub

    ''' <summary>
    ''' Reverses StartWatchingTables; the listener object is kept and only its subscription is
    ''' stopped.
    ''' </summary>
    Public Overrides Sub StopWatchingTables()
        m_bSoftwareEventsEnabled = False
        MyBase.StopWatchingTables()
        If m_MqttListener IsNot Nothing Then m_MqttListener.StopMQTTEventSubscription()
    End Sub

    ''' <summary>
    ''' Classifies an incoming MQTT payload and queues the raw bytes as a software event only when a
    ''' recognised type is found.
    ''' </summary>
    Private Sub getFeenicsEventData(bytesData As Byte())
        Dim sErr As String = ""
        ' -1 is the "not recognised" marker; it stays -1 when decoding fails or no known type
        ' appears.
        Dim operationEventListType As LISTS = -1
        Try
            ' If decoding fails this is Nothing, ContainsKey then throws, and the Catch below logs
            ' it, leaving the marker at -1.
            Dim eventJsonObject As JObject = GetEventMessageData(bytesData)

            If eventJsonObject.ContainsKey("Types") Then
                Dim jTypes As JArray = eventJsonObject("Types").ToObject(Of JArray)()

                ' The first recognised entry in array order decides. Example: Types
                ' ["Person","AccessLevel"] maps to users, because "Person" comes first.
                For Each it As String In jTypes
                    Select Case it
                        Case "AccessLevel"
                            operationEventListType = LISTS.GROUPS_USERS
                            Exit For
                        Case "Person"
                            operationEventListType = LISTS.users
                            Exit For
                        Case "ImagePointer"
                            operationEventListType = LISTS.users
                            Exit For
                        Case "CardAssignment"
                            operationEventListType = LISTS.badges
                            Exit For
                        Case "EventMessage"
                            operationEventListType = LISTS.ACTIVITIES
                            Exit For
                    End Select
                Next

            End If

        Catch ex As Exception
            RaiseLoggedEvent("Error Occured paring Event data from feenics!!" & ex.Message, LOG_TYPE.INFORMATION)
        End Try

        If operationEventListType <> -1 Then
            ' The bytes are queued unchanged; the classified list type only gates queuing and sets
            ' the fourth argument, which is False just for EventMessage payloads, while the list
            ' argument passed is always LISTS.users.
            InsertSoftwareEventObject((bytesData), sErr, CStr(True), (operationEventListType <> LISTS.ACTIVITIES), LISTS.users)
        End If
    End Sub

    ''' <summary>
    ''' Queue path: parses with the caller's connection and transaction, so lst must already be a
    ''' list.
    ''' </summary>
    Public Overrides Function ProcessMessageQueueSoftwareEventList(obj As Object, ByRef lst As List(Of BaseData), conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Return ParseSingleEventRow(obj, lst, conn, trans, sErr)
    End Function

    Public Overrides Sub ProcessSoftwareEvents()
        MyBase.ProcessSoftwareEvents()
    End Sub

    ''' <summary>
    ''' lType and bRemoveEvent are not used; the list is created when missing because parsing adds
    ''' to it, then parsing runs with no connection or transaction.
    ''' </summary>
    Public Overrides Function ProcessSoftwareEvent(obj As Object, lType As LISTS, ByRef lBaseData As List(Of BaseData), bRemoveEvent As Boolean, ByRef sErr As String) As Boolean
        Dim bRet As Boolean

        If lBaseData Is Nothing Then lBaseData = New List(Of BaseData)

        bRet = ParseSingleEventRow(obj, lBaseData, Nothing, Nothing, sErr)

        ' Records produced by parsing are already raised inside ParseSingleEventRow, so the
        ' parse result is returned as is.
        Return bRet

    End Function

    ''' <summary>
    ''' Decodes one queued payload, appends the records it produces to lst, and raises them as one
    ''' batch.
    ''' </summary>
    Public Function ParseSingleEventRow(obj As Object, lst As List(Of BaseData), conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        RaiseLoggedEvent("In Process Events!!", LOG_TYPE.VERBOSE)

        ' Stays True when the payload has no "Types" key, in which case nothing is added or
        ' raised; decode or parse errors set it to False.
        Dim bRet As Boolean = True

        Try
            Dim eventJsonObject As JObject = GetEventMessageData(obj)
            If eventJsonObject.ContainsKey("Types") Then
                parseEventData(eventJsonObject, lst, bRet, sErr, conn, trans)
                ' Counts the whole list, so records already present on entry are raised again
                ' along with the new ones.
                If lst.Count > 0 Then
                    RaiseMessageQueueDataChanged(lst)
                End If
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Error Occured in Events!!" & ex.Message, LOG_TYPE.INFORMATION)
        End Try


        Return bRet
    End Function

    ''' <summary>
    ''' Payloads are BSON EventMessageData whose EventDataBsonBase64 field holds a second,
    ''' base64-encoded BSON document. That inner document is decoded and its text form parsed as
    ''' JSON. Returns Nothing after logging on any failure.
    ''' </summary>
    Private Function GetEventMessageData(obj As Object) As JObject
        Dim eventJsonObject As JObject = Nothing
        Try
            Dim eventMessage As EventMessageData = BsonSerializer.Deserialize(Of Feenics.Keep.WebApi.Model.EventMessageData)(obj)
            eventJsonObject = JObject.Parse(Convert.FromBase64String(eventMessage.EventDataBsonBase64).FromBson(Of Object)().ToString())
            Return eventJsonObject
        Catch ex As Exception
            RaiseLoggedEvent("Error Occured in converting Event bytes data to EventMessageData : " & ex.Message, LOG_TYPE.INFORMATION)
        End Try
        Return eventJsonObject
    End Function

    ''' <summary>
    ''' Maps one decoded event to records: event messages go to the activity lookup, DELETE yields
    ''' tombstone records, and POST or PUT yields user or group records.
    ''' </summary>
    Private Sub parseEventData(ByRef jsonObject As JObject, ByRef lstOut As List(Of BaseData), ByRef bRet As Boolean, ByRef sErr As String, ByRef conn As DbConnection, ByRef trans As DbTransaction)
        Try
            Dim personInfo As Boolean = False
            Dim accesslevelInfo As Boolean = False
            Dim eventMessage As Boolean = False

            Dim jTypes As JArray = jsonObject("Types").ToObject(Of JArray)()

            ' Only presence matters. "AccessLevel" sets personInfo and "Person" sets
            ' accesslevelInfo, and these flags later decide which delete records are suppressed.
            For Each it As JToken In jTypes
                Select Case it.ToString()
                    Case "AccessLevel"
                        personInfo = True
                    Case "Person"
                        accesslevelInfo = True
                    Case "CardAssignment", "ImagePointer"
                    Case "EventMessage"
                        eventMessage = True
                End Select
            Next

            ' EventMessage takes precedence: such an event is handled only as an activity,
            ' whatever other types it lists.
            If eventMessage Then
                'storing event message data.
                LookUpActivityEventData(jsonObject, lstOut, conn, trans)
                Exit Sub
            End If

            ' A missing Action throws here, which the Catch turns into bRet False; actions other
            ' than DELETE, POST and PUT fall through without output.
            Dim sAction As String = jsonObject("Action").ToString()

            If sAction = "DELETE" Then
                If jsonObject.ContainsKey("BeforeData") Then
                    Dim object_beforeData As JObject = jsonObject("BeforeData")
                    If object_beforeData.Count < 1 Then
                        ' we don't have data to process
                        Exit Sub
                    End If
                    ' Only the external key survives a delete; the record is matched later by
                    ' external_id.
                    Dim delExternelId As String = object_beforeData("Key").ToString()

                    'type object mapping
                    Dim jtTypeOject As JArray = object_beforeData("_t").ToObject(Of JArray)()
                    ' "_t" is the list of type discriminators of the stored document, and each
                    ' recognised name adds one record.
                    For Each item As JValue In jtTypeOject
                        Select Case item.Value.ToString
                            Case "PersonInfo"
                                ' A PersonInfo delete is emitted only when Types lacks
                                ' "AccessLevel"; an AccessLevelInfo delete likewise only when
                                ' Types lacks "Person". Card assignment deletes are always
                                ' emitted.
                                If Not personInfo Then
                                    Dim userDataToDeal As New UserData()
                                    userDataToDeal.external_id = delExternelId
                                    userDataToDeal.deleted_at = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert
                                    ' Tombstone holds just external_id and a deleted_at stamp
                                    ' taken from UtcNowForDBInsert.
                                    lstOut.Add(userDataToDeal)
                                End If
                            Case "CardAssignmentInfo"
                                Dim badgeDataToDeal As New BadgeData()
                                badgeDataToDeal.external_id = delExternelId
                                badgeDataToDeal.deleted_at = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert
                                lstOut.Add(badgeDataToDeal)
                            Case "AccessLevelInfo"
                                If Not accesslevelInfo Then
                                    Dim groupDataToDeal As New GroupData()
                                    groupDataToDeal.external_id = delExternelId
                                    groupDataToDeal.deleted_at = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert
                                    lstOut.Add(groupDataToDeal)
                                End If
                        End Select
                    Next
                End If
            ElseIf sAction = "POST" Or sAction = "PUT" Then
                ' For POST and PUT the new state comes from AfterData, and an empty object
                ' produces nothing.
                If jsonObject.ContainsKey("AfterData") Then
                    Dim personInfoObject As JObject = jsonObject("AfterData")
                    If personInfoObject.Count < 1 Then
                        ' we don't have data to process
                        Exit Sub
                    End If
                    'type object mapping
                    Dim jtTypeOject As JArray = personInfoObject("_t").ToObject(Of JArray)()
                    For Each item As JValue In jtTypeOject
                        Select Case item.Value.ToString
                            Case "PersonInfo"
                                Dim personDataInfo As PersonInfo = JsonConvert.DeserializeObject(Of PersonInfo)(personInfoObject.ToString())
                                ' lookupUserData receives the personInfo flag, so it is told
                                ' whether Types included "AccessLevel".
                                lookupUserData(personDataInfo, lstOut, personInfo, conn, trans)
                            Case "CardAssignmentInfo"
                                Dim cardDataInfo As CardAssignmentInfo = JsonConvert.DeserializeObject(Of CardAssignmentInfo)(personInfoObject.ToString())
                            Case "AccessLevelInfo"
                                Dim groupDataInfo As AccessLevelInfo = JsonConvert.DeserializeObject(Of AccessLevelInfo)(personInfoObject.ToString())
                                ' MapGroupData may return Nothing, in which case no group record
                                ' is added.
                                Dim grpD As GroupData = MapGroupData(groupDataInfo)
                                If grpD IsNot Nothing Then lstOut.Add(grpD)
                        End Select
                    Next
                End If
            End If
        Catch ex As Exception
            ' Any failure while mapping is reported through the ByRef bRet, so ParseSingleEventRow
            ' returns False while records already added remain in the list.
            bRet = False
            RaiseLoggedEvent("Error Occured in process event data!!" & ex.Message, LOG_TYPE.INFORMATION)
        End Try

    End Sub

#End Region
End Class
