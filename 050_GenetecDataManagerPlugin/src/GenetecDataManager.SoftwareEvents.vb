' Drains a database-backed queue of software events for the Genetec data manager.
' ProcessSoftwareEvents reads small batches of queued rows, deserializes each by its list type and
' hands it to ProcessSoftwareEvent, which runs ProcessLocalSoftwareEvent in its own transaction
' and, after commit, raises a data-changed notification. The outcome of every row is gathered
' first and then written back in one shared transaction: the row is either marked processed (or
' deleted) or given a higher retry count and error text. Polling is skipped entirely when MSMQ is
' enabled. XML serializers for writing events are cached per runtime type in htSerializers.
Imports System.IO
Imports System.Data.Common
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Text
Imports System.Runtime.Serialization
Imports DataManagerBase
Imports DataManagerBase.modDataManagerEnums
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports XPressEntry


Partial Public Class GenetecDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' Cache of XmlSerializer instances keyed by the Type being serialized, filled lazily in
    ''' SerializeSoftwareEventObject so each type's serializer is built once and then reused.
    ''' </summary>
    Private htSerializers As Hashtable

#Region "Process Software Event"

    ''' <summary>
    ''' Dispatches one event to the handler for its list, using the caller's connection and
    ''' transaction without committing or rolling back. A list type with no case leaves the result
    ''' False, so ProcessSoftwareEvent rolls back. Exceptions in a handler are caught here and
    ''' return False with sErr filled.
    ''' </summary>
    Public Function ProcessLocalSoftwareEvent(ByVal obj As Object, ByVal lType As modDataManagerEnums.LISTS, ByRef lBaseData As List(Of BaseData), ByVal bRemoveEvent As Boolean, ByRef sErr As String, ByVal conn As DbConnection, ByVal trans As DbTransaction) As Boolean
        Dim bRet As Boolean = False
        ' This conversion sits outside the Try, so an object that is not a SerializableSWEvent
        ' throws to the caller. There the exception handler rolls back and returns False.
        Dim se As SerializableSWEvent = obj

        Try
            Dim bd As BaseData = Nothing
            Select Case lType
                Case modDataManagerEnums.LISTS.ACTIVITIES
                    ' Only the activity path receives a single record back; the other handlers are
                    ' given lBaseData to fill themselves.
                    bRet = GenetecMapActivity(obj, bd, conn, trans)
                    If bd IsNot Nothing Then lBaseData.Add(bd)

                Case modDataManagerEnums.LISTS.USERS
                    RaiseLoggedEvent("Cardholder Event with GUID: " & se.guid.ToString, LOG_TYPE.DEBUG)
                    bRet = GenetecProcessCardholderSoftwareEvent(obj, lBaseData, conn, trans)

                Case modDataManagerEnums.LISTS.BADGES
                    RaiseLoggedEvent("Credential Event with GUID: " & se.guid.ToString, LOG_TYPE.DEBUG)
                    bRet = HandleCardSoftwareEvent(obj, lBaseData, conn, trans)

                Case modDataManagerEnums.LISTS.GROUPS
                    RaiseLoggedEvent("Access Rule Event with GUID: " & se.guid.ToString, LOG_TYPE.DEBUG)
                    bRet = HandleAccessRuleEvent(obj, lBaseData, conn, trans)

            End Select
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to process software event: " & ex.Message, LOG_TYPE.ERROR)
            sErr = GetExceptionText(ex)
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' The Static flag makes a call that arrives while a batch is still running return at once.
    ''' Every early exit clears the flag, or later calls would be blocked for good.
    ''' </summary>
    Public Overrides Sub ProcessSoftwareEvents()
        If m_bEnableMSMQ Then
            Exit Sub
        End If
        Static bProcessing As Boolean = False
        If bProcessing Then
            Exit Sub
        End If
        bProcessing = True

        Dim sErr As String = ""

        Dim conn As DbConnection = Nothing
        Dim trans As DbTransaction = Nothing

        Try
            If g_dbConn Is Nothing Then
                bProcessing = False
                Exit Sub
            End If

            Dim htRecordsToMarkAsProcessed As Hashtable = New Hashtable
            Dim htErrorsToUpdate As Hashtable = New Hashtable

            ' Picks unprocessed rows whose retry count is still below the limit, oldest id first,
            ' at most 10 per call. With a limit of 3, rows with retry_count NULL, 0, 1 or 2
            ' qualify, and a row stored with 3 is never selected again.
            Dim sQuery As String = "SELECT * FROM software_event_queue " & _
                                   "WHERE processed = 0 " & _
                                   "AND (retry_count IS NULL OR retry_count < " & m_iSoftwareRetryCount & ") " & _
                                   "ORDER BY id ASC " & _
                                   "LIMIT 10"
            Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sQuery)
            If dt Is Nothing OrElse dt.Rows.Count <= 0 Then
                bProcessing = False
                Exit Sub
            End If

            ' Each row is processed in its own transaction through ProcessSoftwareEvent. Only the
            ' outcome is recorded here, in two tables keyed by row id, and the queue is updated
            ' after the loop.
            For Each row As DataRow In dt.Rows
                Dim obj As Object = Nothing
                sErr = ""
                Try
                    Dim iType As Integer = NullToInteger(row("type"), -1)
                    Dim sSerializedData As String = NullToString(row("serialized_data"), "")
                    ' A deserialization error is caught inside the called function and comes back
                    ' as Nothing, which sends the row to the failure branch below.
                    obj = DeserializeSoftwareEventObjectWithType(sSerializedData, iType)
                Catch ex As Exception
                    sErr = ex.Message
                End Try

                Dim lType As LISTS
                Dim sType As String = NullToString(row("type"), "")
                ' An empty type column leaves lType at the enum's default value of zero.
                If sType <> "" Then
                    lType = CInt(sType)
                End If

                If obj IsNot Nothing Then
                    Dim _list = New List(Of BaseData)
                    ' On success _list holds the mapped records, and they are saved with the row
                    ' id so they can be written into serialized_data_mapped.
                    Dim bProcessed As Boolean = ProcessSoftwareEvent(obj, lType, _list, NullToBoolean(row("remove_event")), sErr)
                    If bProcessed Then
                        htRecordsToMarkAsProcessed(NullToInteger(row("id"), -1)) = _list
                    Else
                        ' With a NULL retry_count, a failed process stores 0 + 1 = 1, as does a
                        ' failed deserialization below.
                        Dim iRetryCount As Integer = NullToInteger(row("retry_count"), 0)
                        Dim kv = New KeyValuePair(Of Integer, String)(iRetryCount + 1, sErr)
                        htErrorsToUpdate(NullToInteger(row("id"), -1)) = kv
                    End If
                Else
                    Dim iRetryCount As Integer = NullToInteger(row("retry_count"), 0)
                    sErr = "Failed to Deserialize ManagementBaseObject." & vbCrLf & sErr
                    Dim kv = New KeyValuePair(Of Integer, String)(iRetryCount + 1, sErr)
                    htErrorsToUpdate(NullToInteger(row("id"), -1)) = kv
                End If
            Next

            ' Bookkeeping uses its own connection and a single transaction, committed only once
            ' every row has been written. An exception before the commit leaves all rows of the
            ' batch unprocessed, so they are selected again on the next call.
            conn = g_dbConn.CreateDbConnection()
            conn.Open()
            trans = conn.BeginTransaction()

            For Each dicEntry As DictionaryEntry In htRecordsToMarkAsProcessed
                Dim lData As List(Of BaseData) = dicEntry.Value
                Dim id As Integer = CInt(dicEntry.Key)
                ' Depending on configuration, a processed row is either deleted or kept with
                ' processed set and its mapped data attached.
                If m_bDeleteSoftwareEvents Then
                    sQuery = "DELETE FROM software_event_queue WHERE id = " & id
                    If g_dbConn.ExecuteNonQuery(sQuery, sErr, conn, trans) = -1 Then
                        RaiseLoggedEvent("Failed to update software_event_queue id " & id & " as processed.  " & sErr, LOG_TYPE.ERROR)
                    End If
                Else
                    Dim lFields As New List(Of String)
                    Dim lValues As New List(Of Object)
                    Dim sSerialData As String = ""

                    Try
                        ' The mapped records are written as indented XML. If that fails, the row
                        ' is still marked processed, only without serialized_data_mapped, because
                        ' the field is added only after the write succeeds.
                        Dim serializer As New Runtime.Serialization.DataContractSerializer(GetType(List(Of BaseData)))
                        Using stringwriter As New System.IO.StringWriter
                            Using writer As New XmlTextWriter(stringwriter)
                                writer.Formatting = Formatting.Indented
                                serializer.WriteObject(writer, lData)
                                sSerialData = stringwriter.GetStringBuilder.ToString
                            End Using
                        End Using

                        lFields.Add("serialized_data_mapped")
                        lValues.Add(sSerialData)

                    Catch ex As Exception
                        RaiseLoggedEvent("Failed to serialize the processed data: " & ex.Message & vbCrLf & "Software_event_queue id " & id & " is being marked as processed.", LOG_TYPE.DEBUG)
                    End Try

                    lFields.Add("processed")
                    lValues.Add(True)
                    lFields.Add("updated_at")
                    lValues.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert())
                    If g_dbConn.UpdateRecord(lFields, lValues, "software_event_queue", g_dbConn.ConnectionString, " WHERE id = " & id, , conn, trans, sErr) = -1 Then
                        RaiseLoggedEvent("Failed to update software_event_queue id " & id & " as processed.  " & sErr, LOG_TYPE.ERROR)
                    End If
                End If
            Next

            ' Failed rows get the incremented retry count and the error text. A failed update here
            ' is only logged and does not stop the remaining rows.
            For Each dicEntry As DictionaryEntry In htErrorsToUpdate
                Dim id As Integer = CInt(dicEntry.Key)
                Dim kv As KeyValuePair(Of Integer, String) = dicEntry.Value
                Dim iRetryCount As Integer = kv.Key
                Dim sErrorText As String = kv.Value

                Dim lFields As New List(Of String)
                Dim lValues As New List(Of Object)

                lFields.Add("retry_count")
                lValues.Add(iRetryCount)
                lFields.Add("last_error")
                lValues.Add(sErrorText)
                lFields.Add("updated_at")
                lValues.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert())

                If g_dbConn.UpdateRecord(lFields, lValues, "software_event_queue", g_dbConn.ConnectionString(), " WHERE id = " & id, , conn, trans, sErr) = -1 Then
                    RaiseLoggedEvent("Failed to update software_event_queue id " & id & " as processed.  " & sErr, LOG_TYPE.ERROR)
                Else
                    ' Once the stored count reaches the limit, the selection query no longer
                    ' returns the row. With a limit of 3, a row that fails with retry_count 2 is
                    ' stored as 3, logged here and then left alone.
                    If iRetryCount >= m_iSoftwareRetryCount Then
                        RaiseLoggedEvent("Retry Count exceeded max retry count for id " & id, LOG_TYPE.ERROR)
                    End If
                End If
            Next

            trans.Commit()

        Catch ex As Exception
            RaiseLoggedEvent("Error ProcessingSoftwareEvent: " & GetExceptionText(ex), LOG_TYPE.ERROR)
        Finally
            ' The transaction is disposed whether or not it was committed, and the connection is
            ' closed. The flag is cleared after the Try because every exception is caught inside
            ' it.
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
        bProcessing = False

    End Sub

    ''' <summary>
    ''' Builds an XmlSerializer once for the runtime type of obj, with SerializableSWEvent as an
    ''' extra known type, and reuses it from htSerializers on later calls.
    ''' </summary>
    Public Overrides Function SerializeSoftwareEventObject(ByVal obj As Object) As String
        Static lExtraTypes() As Type = {GetType(SerializableSWEvent)}

        Dim objType As Type
        Dim sb As StringBuilder

        If TypeOf obj Is GenetecMSMQEvent Then
            objType = CType(obj, GenetecMSMQEvent).GetType
        Else
            objType = obj.GetType
        End If

        sb = New StringBuilder
        Using writer As New System.IO.StringWriter
            If Not htSerializers.Contains(objType) Then
                htSerializers(objType) = New XmlSerializer(objType, lExtraTypes)
            End If
            CType(htSerializers(objType), XmlSerializer).Serialize(writer, obj)
            sb = writer.GetStringBuilder
        End Using
        obj = Nothing

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Chooses the target type from the list: activities become SerializableActivitySWEvent, groups
    ''' become SerializableAccessLevelEntitySWEvent, and every other list becomes
    ''' SerializableEntitySWEvent. A new serializer is built on each call. Any error is logged and
    ''' Nothing is returned.
    ''' </summary>
    Protected Function DeserializeSoftwareEventObjectWithType(ByVal obj As String, ByVal iType As modDataManagerEnums.LISTS) As Object
        Dim oReturn As Object = Nothing

        Dim serializer As XmlSerializer = Nothing
        Try
            If iType = LISTS.ACTIVITIES Then
                serializer = New XmlSerializer(GetType(SerializableActivitySWEvent))
            ElseIf iType = LISTS.GROUPS Then
                serializer = New XmlSerializer(GetType(SerializableAccessLevelEntitySWEvent))
            Else
                serializer = New XmlSerializer(GetType(SerializableEntitySWEvent))
            End If

            Using reader As New System.IO.StringReader(obj)
                oReturn = serializer.Deserialize(reader)
            End Using

        Catch ex As Exception
            RaiseLoggedEvent("ERROR DESERIALIZING: " & GetExceptionText(ex), LOG_TYPE.ERROR)
        End Try

        Return oReturn
    End Function

    ''' <summary>
    ''' The Static serializer is built on the first call and shared by later ones. A parse failure
    ''' is logged and returns Nothing.
    ''' </summary>
    Protected Function DeserializeSoftwareEventMSMQ(ByVal obj As String) As GenetecMSMQEvent
        Static lExtraTypes() As Type = {GetType(SerializableSWEvent)}
        Static serializer As XmlSerializer = New XmlSerializer(GetType(GenetecMSMQEvent), lExtraTypes)

        Dim gMSMQe As GenetecMSMQEvent = Nothing
        Try
            Using reader As New System.IO.StringReader(obj)
                gMSMQe = serializer.Deserialize(reader)
            End Using

        Catch ex As Exception
            RaiseLoggedEvent("ERROR DESERIALIZING: " & GetExceptionText(ex), LOG_TYPE.ERROR)
        End Try

        Return gMSMQe
    End Function

    Protected Overrides Function GetDeserializedObjectEventText(ByVal sData As String) As String
        Dim sRet As String = ""
        ' Empty input returns an empty string without deserializing anything.
        If sData <> "" Then
            Dim obj As SerializableSWEvent = DeserializeSoftwareEventObject(sData)
            sRet = obj.PrintFieldValues
        End If
        Return sRet
    End Function

#End Region

    ''' <summary>
    ''' Owns the connection and transaction for a single event. A failed local result rolls back,
    ''' and a success commits. After the commit, the result of the data-changed notification becomes
    ''' the return value, so a failed notification reports False even though the data is already
    ''' committed, and ProcessSoftwareEvents then records a retry for that row.
    ''' </summary>
    Public Overrides Function ProcessSoftwareEvent(ByVal obj As Object, ByVal lType As modDataManagerEnums.LISTS, ByRef lBaseData As List(Of BaseData), ByVal bRemoveEvent As Boolean, ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False

        Dim conn As DbConnection = Nothing
        Dim trans As DbTransaction = Nothing

        Try
            conn = g_dbConn.CreateDbConnection()

            conn.Open()
            trans = conn.BeginTransaction

            bRet = ProcessLocalSoftwareEvent(obj, lType, lBaseData, bRemoveEvent, sErr, conn, trans)

            If bRet Then
                trans.Commit()
                ' The notification is raised only after the commit and only when there are mapped
                ' records; with an empty list the committed True is returned as is.
                If lBaseData.Count > 0 Then bRet = RaiseMessageQueueDataChanged(lBaseData)
            Else
                trans.Rollback()
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Failed to process software event: " & ex.Message, LOG_TYPE.ERROR)
            sErr = GetExceptionText(ex)
            ' The transaction exists only if BeginTransaction succeeded. An exception while
            ' opening the connection skips the rollback, and the Finally block still disposes both
            ' objects.
            If trans IsNot Nothing Then
                trans.Rollback()
            End If
            Return False

        Finally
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

        Return bRet
    End Function

End Class
