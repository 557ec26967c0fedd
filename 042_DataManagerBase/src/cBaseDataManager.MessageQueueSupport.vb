' Queues software event objects either to a message queue through msgQProcessor or as rows in the
' software_event_queue table, and later drains that table in batches. ProcessSoftwareEvents reads
' pending rows, deserializes each one and hands it to the overridable ProcessSoftwareEvent,
' collecting successes and failures in memory. It then writes all outcomes in one transaction:
' successful rows are deleted or marked processed, and failed rows get a higher retry count and
' the last error. RaiseMessageQueueDataChanged sorts changed BaseData records by concrete type and
' deletion state, and raises them in a fixed dependency order. The processing hooks here return
' fixed values, so real handling depends on derived managers overriding them.
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Xml
Imports System.Data.Common

Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Models
Imports Ralvaria.Utilities.LanguageEnums

Partial Public MustInherit Class cBaseDataManager
    Implements IDataManager

#Region "MSMQ Support Functions"
    ''' <summary>
    ''' Serializes each object unless bAlreadySerialized is set, collects the results, and sends
    ''' them in one SendMessages call. Returns True only when that send completes without throwing.
    ''' A Nothing or empty input is logged and returns False. Any exception from serialization or
    ''' sending is logged and also returns False. sErr is not assigned here.
    ''' </summary>
    Protected Overridable Function InsertSoftwareEventObjectsIntoMessageQueue(objs As IEnumerable(Of Object), ByRef sErr As String, Optional bAlreadySerialized As Boolean = False) As Boolean
        Dim bResult As Boolean = False
        Dim messages As New List(Of String)
        ' Count on an IEnumerable enumerates the sequence, so objs is walked once here and again
        ' by the loop.
        If objs IsNot Nothing AndAlso objs.Count > 0 Then
            Try
                For Each obj In objs
                    Dim serializedevent As Object = Nothing
                    If Not bAlreadySerialized Then
                        serializedevent = SerializeSoftwareEventObject(obj)
                    Else
                        serializedevent = obj
                    End If
                    ' When bAlreadySerialized is set, the object is added unchanged and is
                    ' converted to String when it goes into the list.
                    messages.Add(serializedevent)
                Next
                If messages IsNot Nothing AndAlso messages.Count > 0 Then 'Ensure the messages object has content
                    ' Sending happens only after every object has serialized, so an exception part
                    ' way through the loop sends nothing from the batch.
                    msgQProcessor.SendMessages(messages)
                    bResult = True
                End If
            Catch ex As Exception
                RaiseLoggedEvent("Error in Message Queue Insert: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
                bResult = False
            End Try
        Else
            RaiseLoggedEvent("Message Queue object is null", LOG_TYPE.ERROR)
            bResult = False
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Writes one row into software_event_queue holding the type, the serialized payload, the
    ''' removal flag, timestamps and an external id. ProcessSoftwareEvents later reads these columns
    ''' back. Returns the InsertRecord result. A Nothing object, a blank serialized string or any
    ''' exception all leave the result False.
    ''' </summary>
    Protected Overridable Function InsertSoftwareEventObjectIntoDatabase(obj As Object, lType As LISTS, bRemoveEvent As Boolean, ByRef sErr As String, Optional ByVal sUniqueExternalID As String = "", Optional bAlreadySerialized As Boolean = False) As Boolean
        Dim bResult As Boolean = False
        If obj IsNot Nothing Then
            Try
                Dim serializedevent As Object = Nothing
                If Not bAlreadySerialized Then
                    serializedevent = SerializeSoftwareEventObject(obj)
                Else
                    serializedevent = obj
                End If

                ' Only a String result is checked for blankness. A whitespace-only string counts
                ' as a failed serialization, so no row is inserted and bResult stays False.
                If TypeOf serializedevent Is String AndAlso serializedevent.Trim = "" Then
                    sErr = ""
                    RaiseLoggedEvent("Failed to serialize Object: " & sErr, LOG_TYPE.ERROR)
                Else
                    Dim lstColumns As New List(Of String)
                    Dim lstValues As New List(Of Object)

                    lstColumns.Add("type")
                    ' The enum is stored as its integer value. ProcessSoftwareEvents turns that
                    ' column back into LISTS with CType on its string form.
                    lstValues.Add(CInt(lType))
                    lstColumns.Add("serialized_data")
                    lstValues.Add(serializedevent)
                    lstColumns.Add("remove_event")
                    lstValues.Add(bRemoveEvent)
                    lstColumns.Add("created_at")
                    lstValues.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert)
                    lstColumns.Add("updated_at")
                    lstValues.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert)
                    lstColumns.Add("external_id")
                    ' The optional external id defaults to an empty string and is stored as given.
                    lstValues.Add(sUniqueExternalID)

                    Dim newRecordId As Integer = -1
                    ' newRecordId is filled ByRef by InsertRecord and is used here only in the
                    ' debug log line.
                    bResult = g_dbConn.InsertRecord(lstColumns, lstValues, "software_event_queue", Nothing, Nothing, Nothing, sErr, True, newRecordId)
                    If Not bResult Then
                        RaiseLoggedEvent("Failed to Queue Software Event.  Serialized Data: " & serializedevent, LOG_TYPE.ERROR)
                    Else
                        RaiseLoggedEvent("Software Event inserted: ID = " & newRecordId, LOG_TYPE.DEBUG)
                    End If
                End If
            Catch ex As Exception
                ' Exceptions from InsertRecord also land here, not only serialization errors, and
                ' the method returns False.
                RaiseLoggedEvent("Failed to Serialize event to Base 64", LOG_TYPE.ERROR)
                bResult = False
            End Try
        Else
            RaiseLoggedEvent("Software Event Management object is null", LOG_TYPE.ERROR)
            bResult = False
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' The base version does no work and reports success, so overriding it is the only way to add
    ''' post-processing.
    ''' </summary>
    Protected Overridable Function PostProcessMessageQueueEvents(ByRef lstData As List(Of BaseData)) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Sorts each record into an updated or removed list by its concrete type, then raises each
    ''' non-empty list. A non-empty deleted_at means removed. Records of types not listed are
    ''' ignored, and a Nothing or empty input raises nothing. The result is True in every case.
    ''' </summary>
    Public Overridable Function RaiseMessageQueueDataChanged(lstData As List(Of BaseData)) As Boolean
        Dim bReturn As Boolean = True

        If lstData IsNot Nothing AndAlso lstData.Count > 0 Then

            Dim lstCompanyUpdated As New List(Of BaseData)
            Dim lstCompanyRemoved As New List(Of BaseData)

            Dim lstZonesUpdated As New List(Of BaseData)
            Dim lstZonesRemoved As New List(Of BaseData)

            Dim lstTimezonesUpdated As New List(Of BaseData)
            Dim lstTimezonesRemoved As New List(Of BaseData)

            Dim lstTimezoneIntervalsUpdated As New List(Of BaseData)
            Dim lstTimezoneIntervalsRemoved As New List(Of BaseData)

            Dim lstUsersUpdated As New List(Of BaseData)
            Dim lstUsersRemoved As New List(Of BaseData)
            Dim lstPicturesUpdated As New List(Of BaseData)
            Dim lstPicturesRemoved As New List(Of BaseData)
            Dim lstBadgesUpdated As New List(Of BaseData)
            Dim lstBadgesRemoved As New List(Of BaseData)

            Dim lstValidationMessagesUpdated As New List(Of BaseData)
            Dim lstValidationMessagesRemoved As New List(Of BaseData)

            Dim lstVehiclesUpdated As New List(Of BaseData)
            Dim lstVehiclesRemoved As New List(Of BaseData)
            Dim lstVehicleTypesUpdated As New List(Of BaseData)
            Dim lstVehicleTypesRemoved As New List(Of BaseData)

            Dim lstUserVehicleTypesUpdated As New List(Of BaseData)
            Dim lstUserVehicleTypesRemoved As New List(Of BaseData)

            Dim lstGroupsUpdated As New List(Of BaseData)
            Dim lstGroupsRemoved As New List(Of BaseData)
            Dim lstGroupsReadersUpdated As New List(Of BaseData)
            Dim lstGroupsReadersRemoved As New List(Of BaseData)
            Dim lstGroupsUsersUpdated As New List(Of BaseData)
            Dim lstGroupsUsersRemoved As New List(Of BaseData)

            Dim lstActivitiesAdded As New List(Of BaseData)
            Dim lstUserLastZoneUpdated As New List(Of BaseData)

            ' The first matching TypeOf branch wins. If one model type derives from another, the
            ' derived type must be tested before its base type or it will land in the base type's
            ' list.
            For Each bd In lstData
                If TypeOf bd Is ActivityData Then
                    ' Activities and user-last-zone records have no removed list. A record with
                    ' deleted_at set is dropped without raising anything.
                    If String.IsNullOrEmpty(bd.deleted_at) Then
                        lstActivitiesAdded.Add(bd)
                    End If
                ElseIf TypeOf bd Is UserLastZoneData Then
                    If String.IsNullOrEmpty(bd.deleted_at) Then
                        lstUserLastZoneUpdated.Add(bd)
                    End If
                ElseIf TypeOf bd Is UserData Then
                    If Not String.IsNullOrEmpty(bd.deleted_at) Then
                        lstUsersRemoved.Add(bd)
                    Else
                        lstUsersUpdated.Add(bd)
                    End If
                ElseIf TypeOf bd Is BadgeData Then
                    If Not String.IsNullOrEmpty(bd.deleted_at) Then
                        lstBadgesRemoved.Add(bd)
                    Else
                        lstBadgesUpdated.Add(bd)
                    End If
                ElseIf TypeOf bd Is PictureData Then
                    If Not String.IsNullOrEmpty(bd.deleted_at) Then
                        lstPicturesRemoved.Add(bd)
                    Else
                        lstPicturesUpdated.Add(bd)
                    End If
                ElseIf TypeOf bd Is ZoneData Then
                    If Not String.IsNullOrEmpty(bd.deleted_at) Then
                        lstZonesRemoved.Add(bd)
                    Else
                        lstZonesUpdated.Add(bd)
                    End If
                ElseIf TypeOf bd Is GroupData Then
                    If Not String.IsNullOrEmpty(bd.deleted_at) Then
                        lstGroupsRemoved.Add(bd)
                    Else
                        lstGroupsUpdated.Add(bd)
                    End If
                ElseIf TypeOf bd Is GroupReaderData Then
                    If Not String.IsNullOrEmpty(bd.deleted_at) Then
                        lstGroupsReadersRemoved.Add(bd)
                    Else
                        lstGroupsReadersUpdated.Add(bd)
                    End If
                ElseIf TypeOf bd Is GroupUserData Then
                    If Not String.IsNullOrEmpty(bd.deleted_at) Then
                        lstGroupsUsersRemoved.Add(bd)
                    Else
                        lstGroupsUsersUpdated.Add(bd)
                    End If
                ElseIf TypeOf bd Is CompanyData Then
                    If Not String.IsNullOrEmpty(bd.deleted_at) Then
                        lstCompanyRemoved.Add(bd)
                    Else
                        lstCompanyUpdated.Add(bd)
                    End If
                ElseIf TypeOf bd Is TimezoneData Then
                    If Not String.IsNullOrEmpty(bd.deleted_at) Then
                        lstTimezonesRemoved.Add(bd)
                    Else
                        lstTimezonesUpdated.Add(bd)
                    End If
                ElseIf TypeOf bd Is TimezoneIntervalData Then
                    If Not String.IsNullOrEmpty(bd.deleted_at) Then
                        lstTimezoneIntervalsRemoved.Add(bd)
                    Else
                        lstTimezoneIntervalsUpdated.Add(bd)
                    End If
                ElseIf TypeOf bd Is ValidationMessageData Then
                    If Not String.IsNullOrEmpty(bd.deleted_at) Then
                        lstValidationMessagesRemoved.Add(bd)
                    Else
                        lstValidationMessagesUpdated.Add(bd)
                    End If
                ElseIf TypeOf bd Is VehicleData Then
                    If Not String.IsNullOrEmpty(bd.deleted_at) Then
                        lstVehiclesRemoved.Add(bd)
                    Else
                        lstVehiclesUpdated.Add(bd)
                    End If
                ElseIf TypeOf bd Is VehicleTypeData Then
                    If Not String.IsNullOrEmpty(bd.deleted_at) Then
                        lstVehicleTypesRemoved.Add(bd)
                    Else
                        lstVehicleTypesUpdated.Add(bd)
                    End If
                ElseIf TypeOf bd Is UserVehicleTypeData Then
                    If Not String.IsNullOrEmpty(bd.deleted_at) Then
                        lstUserVehicleTypesRemoved.Add(bd)
                    Else
                        lstUserVehicleTypesUpdated.Add(bd)
                    End If
                End If
            Next

            '--------------------------------------------------------------------------------
            ' NOTE: ORDER OF OPERATION IS CRITICAL.  DO NOT CHANGE IT UNLESS YOU KNOW WHAT YOU ARE DOING!  
            ' MANY UPDATE ROUTINES ASSUME ONE OF THESE FIELDS WILL ALREADY EXIST.
            '--------------------------------------------------------------------------------
            If lstCompanyUpdated.Count > 0 Then
                ' Reference data (companies, zones, timezones, timezone intervals) is raised
                ' first, then users, pictures, badges, validation messages, vehicles and vehicle
                ' types, then user-vehicle types, groups, group readers and group users.
                ' Activities and last zones are raised last. Within each type, updates go before
                ' removals. For example, a batch holding a new user and a group-user row for that
                ' user raises the user before the group-user.
                RaiseCompaniesUpdated(lstCompanyUpdated)
            End If
            If lstCompanyRemoved.Count > 0 Then
                RaiseCompaniesRemoved(lstCompanyRemoved)
            End If

            If lstZonesUpdated.Count > 0 Then
                RaiseZonesUpdated(lstZonesUpdated)
            End If
            If lstZonesRemoved.Count > 0 Then
                RaiseZonesRemoved(lstZonesRemoved)
            End If

            If lstTimezonesUpdated.Count > 0 Then
                RaiseTimezonesUpdated(lstTimezonesUpdated)
            End If
            If lstTimezonesRemoved.Count > 0 Then
                RaiseTimezonesRemoved(lstTimezonesRemoved)
            End If

            If lstTimezoneIntervalsUpdated.Count > 0 Then
                RaiseTimezoneIntervalsUpdated(lstTimezoneIntervalsUpdated)
            End If
            If lstTimezoneIntervalsRemoved.Count > 0 Then
                RaiseTimezoneIntervalsRemoved(lstTimezoneIntervalsRemoved)
            End If

            If lstUsersUpdated.Count > 0 Then
                RaiseUsersUpdated(lstUsersUpdated, Nothing)
            End If
            If lstUsersRemoved.Count > 0 Then
                RaiseUsersRemoved(lstUsersRemoved)
            End If

            If lstPicturesUpdated.Count > 0 Then
                RaisePicturesUpdated(lstPicturesUpdated)
            End If
            If lstPicturesRemoved.Count > 0 Then
                RaisePicturesRemoved(lstPicturesRemoved)
            End If

            If lstBadgesUpdated.Count > 0 Then
                RaiseBadgesUpdated(lstBadgesUpdated)
            End If
            If lstBadgesRemoved.Count > 0 Then
                RaiseBadgesRemoved(lstBadgesRemoved)
            End If

            If lstValidationMessagesUpdated.Count > 0 Then
                RaiseValidationMessagesUpdated(lstValidationMessagesUpdated)
            End If
            If lstValidationMessagesRemoved.Count > 0 Then
                RaiseValidationMessagesRemoved(lstValidationMessagesRemoved)
            End If

            If lstVehiclesUpdated.Count > 0 Then
                RaiseVehiclesUpdated(lstVehiclesUpdated)
            End If
            If lstVehiclesRemoved.Count > 0 Then
                RaiseVehiclesRemoved(lstVehiclesRemoved)
            End If

            If lstVehicleTypesUpdated.Count > 0 Then
                RaiseVehicleTypesUpdated(lstVehicleTypesUpdated)
            End If
            If lstVehicleTypesRemoved.Count > 0 Then
                RaiseVehicleTypesRemoved(lstVehicleTypesRemoved)
            End If

            If lstUserVehicleTypesUpdated.Count > 0 Then
                RaiseUserVehicleTypesUpdated(lstUserVehicleTypesUpdated)
            End If
            If lstUserVehicleTypesRemoved.Count > 0 Then
                RaiseUserVehicleTypesRemoved(lstUserVehicleTypesRemoved)
            End If

            If lstGroupsUpdated.Count > 0 Then
                RaiseGroupsUpdated(lstGroupsUpdated)
            End If
            If lstGroupsRemoved.Count > 0 Then
                RaiseGroupsRemoved(lstGroupsRemoved)
            End If

            If lstGroupsReadersUpdated.Count > 0 Then
                RaiseGroupsReadersUpdated(lstGroupsReadersUpdated)
            End If
            If lstGroupsReadersRemoved.Count > 0 Then
                RaiseGroupsReadersRemoved(lstGroupsReadersRemoved)
            End If

            If lstGroupsUsersUpdated.Count > 0 Then
                RaiseGroupsUsersUpdated(lstGroupsUsersUpdated)
            End If
            If lstGroupsUsersRemoved.Count > 0 Then
                RaiseGroupsUsersRemoved(lstGroupsUsersRemoved)
            End If


            ' Activities are raised after every entity list, so users or zones that arrive in the
            ' same batch have already been raised.
            If lstActivitiesAdded.Count > 0 Then
                RaiseActivitiesAdded(lstActivitiesAdded)
            End If

            If lstUserLastZoneUpdated.Count > 0 Then
                RaiseUsersLastZoneUpdated(lstUserLastZoneUpdated, False)
            End If

        End If

        ' bReturn is never changed, so callers always get True.
        Return bReturn
    End Function

    ''' <summary>
    ''' The base version handles nothing and returns False; a derived manager overrides it to turn a
    ''' queued object into a BaseData record.
    ''' </summary>
    Public Overridable Function ProcessMessageQueueSoftwareEvent(obj As Object, ByRef bd As BaseData, conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' This is the list form of the hook above and likewise returns False unless overridden.
    ''' </summary>
    Public Overridable Function ProcessMessageQueueSoftwareEventList(obj As Object, ByRef lst As List(Of BaseData), conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' ProcessSoftwareEvents treats False as a failed event. Without an override, every queued row
    ''' has its retry count raised on each pass until it reaches the limit.
    ''' </summary>
    Public Overridable Function ProcessSoftwareEvent(obj As Object, lType As LISTS, ByRef lBaseData As List(Of BaseData), bRemoveEvent As Boolean, ByRef sErr As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Drains the database queue only when MSMQ is disabled. All event handling runs before any
    ''' database write. The later updates share one connection and transaction, which is opened only
    ''' when at least one row was read.
    ''' </summary>
    Overridable Sub ProcessSoftwareEvents()
        If m_bEnableMSMQ Then Exit Sub

        ' A Static local in an instance method keeps one flag per instance across calls, so a call
        ' made while a pass is running returns at once.
        Static IsProcessing As Boolean = False
        If IsProcessing Then Exit Sub
        IsProcessing = True
        ' The flag must be cleared before this early exit, or every later call would return at the
        ' guard above.
        If g_dbConn Is Nothing Then
            IsProcessing = False
            Exit Sub
        End If
        Dim sErr As String = ""

        Dim conn As DbConnection = Nothing
        Dim trans As DbTransaction = Nothing
        Try
            Dim lstProcessedEvents As New Hashtable
            Dim lstErroredEvents As New Hashtable

            ' Selects unprocessed rows whose retry_count is null or below m_iSoftwareRetryCount,
            ' oldest id first, capped at m_iEventProcessingLoopLimit rows. For example, with a
            ' limit of 3, a row at retry_count 2 is picked up; if it fails it is stored as 3 and
            ' is no longer selected. The query uses LIMIT, so the database must accept that
            ' syntax.
            Dim sSQL As String = "SELECT * FROM software_event_queue WHERE processed = 0 AND (retry_count IS NULL OR retry_count < " & m_iSoftwareRetryCount & ") ORDER BY id ASC LIMIT " & m_iEventProcessingLoopLimit
            ' This read runs outside the transaction opened later.
            Dim dtRawList As DataTable = g_dbConn.GetDataTableBySQL(sSQL, Nothing, Nothing, "")

            If dtRawList IsNot Nothing AndAlso dtRawList.Rows.Count > 0 Then
                ' Outcomes are kept in two Hashtables keyed by row id, and none are written until
                ' the loop finishes. A null id becomes key -1.
                For Each dr As DataRow In dtRawList.Rows

                    Dim softwareEventObj As Object = Nothing
                    sErr = ""
                    ' A deserialize failure leaves softwareEventObj as Nothing and keeps the exception
                    ' message in sErr, which the Else branch below puts after its own text.
                    Try
                        Dim sSerialized As String = NullToString(dr("serialized_data"), "")
                        softwareEventObj = DeserializeSoftwareEventObject(sSerialized)
                    Catch ex As Exception
                        sErr = ex.Message
                    End Try

                    Dim lType As LISTS
                    ' CType on a numeric string gives the matching enum value. A non-numeric value
                    ' throws, the outer Catch ends the whole pass, and nothing is written. An
                    ' empty column skips the assignment.
                    Dim temp As String = NullToString(dr("type"), "")
                    If temp <> "" Then
                        lType = CType(temp, LISTS)
                    End If

                    If softwareEventObj IsNot Nothing Then
                        Dim lstBaseData As New List(Of BaseData)
                        ' The remove_event column is passed as a Boolean, and lstBaseData is
                        ' filled by the override with the records the event produced.
                        If ProcessSoftwareEvent(softwareEventObj, lType, lstBaseData, NullToBoolean(dr("remove_event")), sErr) Then
                            lstProcessedEvents(NullToInteger(dr("id"), -1)) = lstBaseData
                        Else
                            'Update the database to increment retry count and last error 
                            Dim iRetryCount As Integer = NullToInteger(dr("retry_count"), 0)
                            ' The pair holds the new retry count and the error text; the database
                            ' is updated with both after the loop.
                            Dim kv As New KeyValuePair(Of Integer, String)(iRetryCount + 1, sErr)
                            lstErroredEvents(NullToInteger(dr("id"), -1)) = kv
                        End If
                    Else
                        'Update the database to increment retry count and last error 
                        Dim iRetryCount As Integer = NullToInteger(dr("retry_count"), 0)
                        ' A deserialization failure is counted as a retry just like a processing
                        ' failure, with its exception text placed after this prefix.
                        sErr = "Failed to Deserialize ManagementBaseObject." & vbCrLf & sErr
                        Dim kv As New KeyValuePair(Of Integer, String)(iRetryCount + 1, sErr)
                        lstErroredEvents(NullToInteger(dr("id"), -1)) = kv
                    End If

                Next

                ' The connection is opened only after all events have been handled, so handler
                ' code never runs inside this transaction.
                conn = g_dbConn.CreateDbConnection("")
                conn.Open()

                trans = conn.BeginTransaction()

                'Now loop through processed events to decide whether we want to delete them or mark them processed.
                Dim de2 As DictionaryEntry
                For Each de1 In lstProcessedEvents
                    de2 = CType(de1, DictionaryEntry)
                    Dim lstBaseData As List(Of BaseData) = CType(de2.Value, List(Of BaseData))
                    Dim iSeqID As Integer = CType(de2.Key, Integer)
                    ' The flag chooses between removing the row and keeping it as processed with
                    ' the resulting records stored as XML.
                    If m_bDeleteSoftwareEvents Then
                        Dim s As String = "DELETE FROM software_event_queue WHERE id = " & iSeqID
                        ' A -1 result is logged but does not stop the loop, and the transaction
                        ' still commits the other changes.
                        If g_dbConn.ExecuteNonQuery(s, sErr, conn, trans) = -1 Then
                            RaiseLoggedEvent("Failed to update software_event_queue id " & iSeqID & " as processed.  " & sErr, LOG_TYPE.ERROR)
                        End If
                    Else
                        Dim lstColumns As New List(Of String)
                        Dim lstValues As New List(Of Object)

                        'HERE WE SERIALIZE THE PROCESSED OBJECT TO XML
                        Dim serializedeventobject As String = ""
                        Try
                            ' DataContractSerializer rejects derived BaseData types it does not
                            ' know about. In that case the Catch logs a warning and the row is
                            ' still marked processed, just without serialized_data_mapped.
                            Dim ser As DataContractSerializer = New DataContractSerializer(GetType(List(Of BaseData)))
                            Using stringwriter = New StringWriter()
                                Using writer = New XmlTextWriter(stringwriter)
                                    writer.Formatting = Formatting.Indented
                                    ser.WriteObject(writer, lstBaseData)
                                    serializedeventobject = stringwriter.GetStringBuilder().ToString()
                                End Using
                            End Using
                            lstColumns.Add("serialized_data_mapped")
                            lstValues.Add(serializedeventobject)
                        Catch ex As Exception
                            RaiseLoggedEvent("Failed to serialize the processed data: " & ex.Message & vbCrLf & "Software_event_queue id " & iSeqID & " is being marked as processed.", LOG_TYPE.WARNING)
                        End Try

                        ' Setting processed excludes the row from the selection query on later
                        ' passes.
                        lstColumns.Add("processed")
                        lstValues.Add(True)
                        lstColumns.Add("updated_at")
                        lstValues.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert)

                        ' The row is matched only by the id appended in the WHERE text, and a -1
                        ' result is logged without stopping the loop.
                        If g_dbConn.UpdateRecord(lstColumns, lstValues, "software_event_queue", g_dbConn.ConnectionString, " WHERE id = " & iSeqID, 0, conn, trans, sErr, False) = -1 Then
                            RaiseLoggedEvent("Failed to update software_event_queue id " & iSeqID & " as processed.  " & sErr, LOG_TYPE.ERROR)
                        End If
                    End If
                Next

                ' Each failed row gets the incremented retry count, the last error and a new
                ' updated_at. For example, with m_iSoftwareRetryCount 5, a row stored at 4 that
                ' fails again is written as 5, logged as exceeded, and never selected again.
                For Each de1 In lstErroredEvents
                    de2 = CType(de1, DictionaryEntry)
                    Dim iSeqID As Integer = CType(de2.Key, Integer)
                    Dim kv As KeyValuePair(Of Integer, String) = CType(de2.Value, KeyValuePair(Of Integer, String))
                    Dim iRetryCount As Integer = kv.Key
                    Dim sError As String = kv.Value

                    Dim lstColumns As New List(Of String)
                    Dim lstValues As New List(Of Object)

                    lstColumns.Add("retry_count")
                    lstValues.Add(iRetryCount)
                    lstColumns.Add("last_error")
                    lstValues.Add(sError)
                    lstColumns.Add("updated_at")
                    lstValues.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert)

                    If g_dbConn.UpdateRecord(lstColumns, lstValues, "software_event_queue", g_dbConn.ConnectionString, " WHERE id = " & iSeqID, 0, conn, trans, sErr, False) = -1 Then
                        RaiseLoggedEvent("Failed to update software_event_queue id " & iSeqID & " as processed.  " & sErr, LOG_TYPE.ERROR)
                    ElseIf iRetryCount >= m_iSoftwareRetryCount Then
                        RaiseLoggedEvent("Retry Count exceeded max retry count for id " & iSeqID, LOG_TYPE.ERROR)
                    End If
                Next

                ' One commit covers every delete and update. An exception before this line skips
                ' the commit, and the transaction is only disposed in Finally.
                trans.Commit()
            End If
        Catch ex As Exception
            ' Exceptions are logged and not rethrown, so the guard flag below is still cleared.
            RaiseLoggedEvent("Error ProcessingSoftwareEvent: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        Finally
            ' Runs whether or not the commit happened, so the transaction and connection are
            ' released on every path after they are created.
            If trans IsNot Nothing Then

                trans.Dispose()
                trans = Nothing
            End If
            If conn IsNot Nothing Then
                If conn.State <> ConnectionState.Closed Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If

        End Try

        ' Clearing the flag lets the next call start a new pass; without it, every later call
        ' would return at the guard.
        IsProcessing = False
    End Sub

#End Region

End Class
