' Buffers handheld text lines in the activity_queue table and drains them in batches on a
' background timer. AddHandheldActivityRecordsToQueue writes all lines of one call in a single
' transaction through InsertLineIntoActivityQueue, then shortens the timer period so the new rows
' are picked up quickly. Each timer tick runs ProcessNextActivityQueueIfPossible, which reads a
' batch, passes every message to the delegate given to the constructor, and deletes the handled
' rows inside one transaction. Once the connection is closed, it raises events carrying what the
' delegate collected. The timer period moves between 10000 ms and 5 ms with the backlog, and
' m_currentInterval records it under tmr_activityQueueLock.
Imports System.Data.Common
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Public Class cActivityQueueProcessing

    ' Adhoc or Prioritized Data processing.
    Private Const LARGE_TIME_TO_PROCESS As Integer = 10000
    ''' <summary>
    ''' Both values are System.Threading.Timer periods in milliseconds: 10000 when the queue is idle
    ''' or blocked, 5 while rows are still waiting.
    ''' </summary>
    Private Const SMALL_TIME_TO_PROCESS As Integer = 5

    ' Needs To be more than this Number (Bulk Data Processing)
    Private Const MIN_QUEUE_SIZE_TO_PROCESS As Integer = 10

    'maximum activity queue to process
    Private Const MAX_QUEUE_SIZE_TO_PROCESS As Integer = 100                'Finite (Prioritized) number of Data Records Processed in a defined Time 
    ''' <summary>
    ''' Compared against a running total of DATALENGTH(message) in bytes, so a batch stops at the
    ''' first row that pushes the cumulative size past this limit.
    ''' </summary>
    Private Const MAX_QUEUE_DATA_SIZE_TO_PROCESS As Integer = 50000000      'Size ensures that no more than 100 Records can be processed for a total of X at any 1 Time. 

    ''' <summary>
    ''' Mirrors the period last passed to the timer so Change is only called on a real transition;
    ''' it is read and written under tmr_activityQueueLock.
    ''' </summary>
    Private m_currentInterval As Integer = LARGE_TIME_TO_PROCESS

    Private tmr_activityQueueLock As New Object
    ''' <summary>
    ''' Set to Nothing by StopProcessing, which AddHandheldActivityRecordsToQueue checks before
    ''' rescheduling.
    ''' </summary>
    Public tmr_activityQueue As System.Threading.Timer = Nothing

    Public Event MusterActivityFinishedByHttp(iFinalMusterID As Integer)
    Public Event LocalUsersCreated(lst As List(Of BaseData))
    Public Event ServerActivity(lst As List(Of ActivityData))
    Public Event ServerLogEntry(lst As List(Of LogEntry))
    Public Event ReaderLocationsUpdated(lst As List(Of ReaderLocationData))

    Private m_HandleHandheldDelegate As HandleHandheldActivityRecordDelegate = Nothing

    Private m_processingLock As New Object
    ''' <summary>
    ''' With a 5 ms period, ticks can arrive while a batch is still running; this flag makes
    ''' overlapping callbacks return at once, and every exit path of the processing method clears it
    ''' under m_processingLock.
    ''' </summary>
    Private m_isProcessing As Boolean = False

    Sub New(hh As HandleHandheldActivityRecordDelegate)
        'assume everyone attaches before calling create timer. since this only ever happens on startup
        Me.m_HandleHandheldDelegate = hh

        ' The first tick fires 10000 ms after construction, so handlers attached before then see
        ' every event.
        CreateActivityQueueTimer()
    End Sub

    ''' <summary>
    ''' Setting both due time and period to Infinite stops further ticks, but a callback already
    ''' running finishes its batch.
    ''' </summary>
    Public Sub StopProcessing()
        SyncLock tmr_activityQueueLock
            If tmr_activityQueue IsNot Nothing Then
                tmr_activityQueue.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                tmr_activityQueue = Nothing
            End If
        End SyncLock
    End Sub

    Private Sub CreateActivityQueueTimer()

        SyncLock tmr_activityQueueLock

            ' The callback ignores its state argument; due time and period are both the large
            ' interval.
            tmr_activityQueue = New Threading.Timer(Sub() ProcessNextActivityQueueIfPossible(), Nothing, LARGE_TIME_TO_PROCESS, LARGE_TIME_TO_PROCESS)

        End SyncLock
        m_currentInterval = LARGE_TIME_TO_PROCESS

    End Sub

    ''' <summary>
    ''' All lines share one connection and transaction, committed once at the end. An exception
    ''' or a line that could not be inserted rolls back every line inserted so far.
    ''' </summary>
    Public Function AddHandheldActivityRecordsToQueue(sLines() As String, sClientEndpoint As String, ByRef sErr As String) As Boolean

        Dim conn As DbConnection = Nothing
        Dim trans As DbTransaction = Nothing

        Dim bSuccess As Boolean = False

        Try
            conn = modDatabase.NewDBConnection(modDatabase.g_sConn, -1)
            conn.Open()
            trans = conn.BeginTransaction(Data.IsolationLevel.ReadCommitted)

            For Each sl In sLines

                ' Blank or very short lines (under 5 characters after trimming, e.g. "abc") are
                ' skipped without error.
                If sl.Trim.Length < 5 Then Continue For

                ' When this setting is off, lines starting with "/all_lists" in any letter case
                ' are dropped instead of queued.
                If modXpressEntry.g_Settings.QueueReaderUpdatesForHandheldStatus = False Then
                    If sl.ToLower.StartsWith("/all_lists") = True Then
                        Continue For
                    End If
                End If

                ' A False result is turned into an exception so the Catch sets sErr and the
                ' Finally rolls back everything inserted so far.
                If InsertLineIntoActivityQueue(sl.Trim, sClientEndpoint, conn, trans) = False Then
                    Throw New Exception("Could not add a line to the activity queue.")
                End If

            Next

            bSuccess = True

        Catch ex As Exception
            sErr = ex.Message
            bSuccess = False
        Finally

            ' If the connection never opened there is no transaction to finish, so cleanup is
            ' skipped.
            If conn IsNot Nothing AndAlso conn.State = ConnectionState.Open Then

                If trans IsNot Nothing Then
                    ' A failed commit still reports failure through sErr and the return value,
                    ' even though every insert succeeded.
                    If bSuccess = True Then
                        Try
                            trans.Commit()
                        Catch ex As Exception
                            sErr = ex.Message
                            bSuccess = False
                        End Try
                        trans.Dispose()
                        trans = Nothing
                    Else
                        trans.Rollback()
                    End If
                End If

                conn.Close()
                conn.Dispose()
            End If
        End Try

        ' Only after a successful commit is the timer asked to fire after 1 ms and then every 5
        ' ms; Change is skipped when already at the fast period, and sErr is left untouched on
        ' success.
        If bSuccess = True Then
            'Set Timer Se we process the data ASAP but use the Thread (Timer) Lock
            SyncLock tmr_activityQueueLock

                If tmr_activityQueue IsNot Nothing AndAlso m_currentInterval <> SMALL_TIME_TO_PROCESS Then
                    tmr_activityQueue.Change(1, SMALL_TIME_TO_PROCESS)
                End If
                m_currentInterval = SMALL_TIME_TO_PROCESS

            End SyncLock

        End If

        Return bSuccess

    End Function

    Public Sub ProcessNextActivityQueueIfPossible()

        ' The check and the set happen under one lock, so only one caller can move the flag from
        ' False to True.
        SyncLock m_processingLock

            'don't run this more than once since its async
            If m_isProcessing = True Then

                Return

            Else
                'start running
                m_isProcessing = True
            End If

        End SyncLock

        Dim bHasDataManagers As Boolean = False

        'do not process queue if we have a dm enabled, as it makes that data stale in the db unless we push it out via DM
        If modXpressEntry.g_Settings Is Nothing Then
            SyncLock m_processingLock
                m_isProcessing = False
            End SyncLock
            Return
        End If

        ' Any entry whose "enable_data_manager" value converts to True counts; when one is enabled
        ' but no external data manager exists, the timer drops back to the slow period and the
        ' rows stay queued.
        If modXpressEntry.g_Settings.DataManagerSettingsList IsNot Nothing AndAlso modXpressEntry.g_Settings.DataManagerSettingsList.Count > 0 Then

            bHasDataManagers = False
            For Each dmSet In modXpressEntry.g_Settings.DataManagerSettingsList
                If dmSet.ContainsKey("enable_data_manager") = True AndAlso CBool(dmSet("enable_data_manager")) = True Then
                    bHasDataManagers = True
                End If
            Next

            If bHasDataManagers = True Then
                If modServiceOnly.g_ExternalDataManager Is Nothing Then
                    SyncLock tmr_activityQueueLock
                        If m_currentInterval <> LARGE_TIME_TO_PROCESS Then
                            tmr_activityQueue.Change(LARGE_TIME_TO_PROCESS, LARGE_TIME_TO_PROCESS)
                            m_currentInterval = LARGE_TIME_TO_PROCESS
                        End If
                    End SyncLock
                    SyncLock m_processingLock
                        m_isProcessing = False
                    End SyncLock
                    Return
                End If
            End If

        End If

        Dim lstActivities As New List(Of ActivityData)
        Dim lstServerLogs As New List(Of LogEntry)
        Dim lstReaderLocations As New List(Of ReaderLocationData)

        Dim sWhereClause As String = ""

        Dim iTotalInQueue As Integer = 0

        Dim conn As DbConnection = Nothing
        Dim trans As DbTransaction = Nothing

        Dim lstCreatedUsers As New List(Of BaseData)
        Dim iMusterHTTPPostIDFinished As Integer = -1
        Dim iValidEventsCount As Integer = 0

        Try

            conn = modDatabase.NewDBConnection(modDatabase.g_sConn, -1)
            conn.Open()

            Dim sSQL As String = ""

            'this is the full dataset
            Dim drQueue As DataRowCollection
            ' The UNION returns the first 10 rows by id unconditionally plus up to the first 100
            ' whose cumulative byte size stays under the limit; overlapping rows appear once.
            ' Example: if row 3 alone is 60,000,000 bytes, rows 1–10 still come from the first
            ' part, but rows 11 onward are excluded because the running total is already over. No
            ' transaction exists yet, so this read runs outside one.
            drQueue = modDatabase.GetDataRowsBySQL("
SELECT b.id, b.[message], b.client FROM
  (SELECT TOP " & MIN_QUEUE_SIZE_TO_PROCESS & " id, [message], client
  FROM activity_queue
  ORDER by ID ASC) as B
  --ORDER by ID ASC
  
  UNION

  SELECT a.id,a.[message], a.client FROM
(
  SELECT TOP " & MAX_QUEUE_SIZE_TO_PROCESS & " id, [message],client, 
  SUM(DATALENGTH(message)) OVER(ORDER BY id ASC 
     ROWS BETWEEN UNBOUNDED PRECEDING AND CURRENT ROW)
          AS RunningTotal
  FROM activity_queue
  ORDER by ID ASC
  ) AS A
WHERE A.RunningTotal < " & MAX_QUEUE_DATA_SIZE_TO_PROCESS & "
ORDER BY id ASC
",
                         conn, trans, sSQL, -1)

            ' An empty result means the queue is drained, so the timer returns to the slow period.
            If drQueue IsNot Nothing AndAlso drQueue.Count = 0 Then

                SyncLock tmr_activityQueueLock
                    If m_currentInterval <> LARGE_TIME_TO_PROCESS Then
                        tmr_activityQueue.Change(LARGE_TIME_TO_PROCESS, LARGE_TIME_TO_PROCESS)
                        m_currentInterval = LARGE_TIME_TO_PROCESS
                    End If
                End SyncLock
                SyncLock m_processingLock
                    m_isProcessing = False
                End SyncLock
                Return
            ElseIf drQueue Is Nothing Then
                AddToAppSpecificDatabaseLog("Database Error processing Activity Queue: " & sSQL, LOG_TYPE.ERROR, LOG_SOURCE.DESKTOP)
                SyncLock m_processingLock
                    m_isProcessing = False
                End SyncLock
                Return
            End If

            ' The count includes the rows just selected, which are not yet deleted. Example: 15
            ' rows gives 15 > 10, so the period becomes 5 ms; exactly 10 rows gives the slow
            ' period even though this batch takes all of them.
            iTotalInQueue = modDatabase.ExecuteScalarQuery("SELECT COUNT(id) from activity_queue",
                                                           "",
                                                           conn,
                                                           trans,
                                                           "")
            If iTotalInQueue > MIN_QUEUE_SIZE_TO_PROCESS Then
                SyncLock tmr_activityQueueLock
                    If m_currentInterval <> SMALL_TIME_TO_PROCESS Then
                        tmr_activityQueue.Change(SMALL_TIME_TO_PROCESS, SMALL_TIME_TO_PROCESS)
                    End If
                    m_currentInterval = SMALL_TIME_TO_PROCESS
                End SyncLock

            Else

                SyncLock tmr_activityQueueLock
                    If m_currentInterval <> LARGE_TIME_TO_PROCESS Then
                        tmr_activityQueue.Change(LARGE_TIME_TO_PROCESS, LARGE_TIME_TO_PROCESS)
                    End If
                    m_currentInterval = LARGE_TIME_TO_PROCESS
                End SyncLock

            End If

            ' The delegate's writes and the final delete share this transaction, so they commit or
            ' fail together.
            trans = conn.BeginTransaction(Data.IsolationLevel.ReadCommitted)

            Dim deleteparams As New List(Of DbParameter)
            sWhereClause = ""

            ' Each row's id is added to the delete list only after the delegate returns without
            ' throwing; rows whose handling threw, or any row when no delegate is set, remain in
            ' the table. The delegate's Boolean result is not checked.
            For iCurCount = 0 To drQueue.Count - 1
                Dim row As DataRow = drQueue(iCurCount)
                Dim sLine As String = row.Item("message").ToString()
                Dim sClient As String = row.Item("client").ToString()

                Try

                    'better to use delegates
                    If m_HandleHandheldDelegate IsNot Nothing Then
                        m_HandleHandheldDelegate.Invoke(sLine.Trim(), iValidEventsCount, sClient, lstActivities, lstServerLogs,
                                                         lstReaderLocations, conn, trans, lstCreatedUsers, iMusterHTTPPostIDFinished)

                        ' Builds a list such as "@id_0,@id_1,@id_2" whose placeholders match the
                        ' parameters added next.
                        sWhereClause &= "@id_" & iCurCount

                        deleteparams.Add(modDatabase.NewDbParameter("id_" & iCurCount, DbType.Int32, row.Item("id"), -1))

                        'do not add comma at end
                        If iCurCount < drQueue.Count - 1 Then
                            sWhereClause &= ","
                        End If
                    Else
                        AddToAppSpecificDatabaseLog("CRITICAL IN ProcessNextActivityQueueIfPossible: Delegate not defined. Event Lost: " & sLine.Trim(), Logging.LOG_TYPE.ERROR, LOG_SOURCE.DESKTOP)
                    End If

                Catch ex As Exception
                    AddToAppSpecificDatabaseLog("CRITICAL IN ProcessNextActivityQueueIfPossible: " & ex.Message & vbCrLf & "Event Lost: " & sLine.Trim() & vbCrLf &
                                                ex.StackTrace,
                                                LOG_TYPE.ERROR, LOG_SOURCE.DESKTOP)
                End Try

            Next

            ' Removes the trailing comma left behind when the last row's handling threw.
            sWhereClause = sWhereClause.TrimEnd(","c)
            Dim sDelete As String = "DELETE from activity_queue where id in (" & sWhereClause & ")"
            modDatabase.ExecuteNonQuery(sDelete, deleteparams, sSQL, conn, trans)

        Catch ex As Exception
            AddToAppSpecificDatabaseLog("CRITICAL IN ProcessNextActivityQueueIfPossible: " & ex.Message & vbCrLf &
                                        ex.StackTrace,
                                        LOG_TYPE.ERROR, LOG_SOURCE.DESKTOP)
        Finally

            Try
                ' The commit is attempted only when at least one row was accepted. If it fails,
                ' the collected lists and muster id are reset so no events report work that was
                ' not saved.
                If sWhereClause <> "" AndAlso trans IsNot Nothing Then
                    Try
                        trans.Commit()
                    Catch ex As Exception
                        lstCreatedUsers.Clear()
                        lstActivities.Clear()
                        lstServerLogs.Clear()
                        lstReaderLocations.Clear()
                        iMusterHTTPPostIDFinished = -1
                        AddToAppSpecificDatabaseLog("CRITICAL IN ProcessNextActivityQueueIfPossible: " & ex.Message, LOG_TYPE.ERROR, LOG_SOURCE.DESKTOP)
                    End Try
                    trans.Dispose()
                    trans = Nothing
                End If

                If conn IsNot Nothing Then

                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                    End If

                    conn.Dispose()

                End If
            Catch ex As Exception
            End Try

        End Try

        'outside of try, need them created for some of the posts.
        'catches some general data problems when a muster record is deleted before it can be used. Not usually but in rare cases in unit testing
        If lstCreatedUsers.Count > 0 Then
            RaiseEvent LocalUsersCreated(lstCreatedUsers)
        End If

        ' -1 is the value meaning no muster finished; only a positive id set by the delegate
        ' raises the event.
        If iMusterHTTPPostIDFinished > 0 Then
            RaiseEvent MusterActivityFinishedByHttp(iMusterHTTPPostIDFinished)
        End If

        ' Exceptions thrown by handlers of these three events are logged instead of ending the
        ' tick.
        Try

            If lstActivities.Count > 0 Then

                RaiseEvent ServerActivity(lstActivities)

            End If

            If lstServerLogs.Count > 0 Then

                RaiseEvent ServerLogEntry(lstServerLogs)

            End If

            If lstReaderLocations.Count > 0 Then
                RaiseEvent ReaderLocationsUpdated(lstReaderLocations)
            End If

        Catch ex As Exception
            AddToAppSpecificDatabaseLog(GetExceptionText(ex, 25),
                                        LOG_TYPE.ERROR, LOG_SOURCE.DESKTOP)
        End Try

        ' Reopens processing to the next timer tick.
        SyncLock m_processingLock
            m_isProcessing = False
        End SyncLock

    End Sub

    ''' <summary>
    ''' Runs on the caller's connection and transaction, so nothing is committed here; any exception
    ''' is logged and reported as False instead of being thrown.
    ''' </summary>
    Public Function InsertLineIntoActivityQueue(sLine As String, sClient As String, conn As DbConnection,
                                                trans As DbTransaction) As Boolean
        Dim bReturn As Boolean = False
        Dim cmdInsert As DbCommand = Nothing

        Try

            ' Parameters are created empty and filled below; both timestamps come from
            ' UtcNowForDBInsert.
            cmdInsert = modDatabase.NewDbCommand("INSERT INTO activity_queue (message,client,updated_at,created_at) VALUES(@message,@client,@updated_at,@created_at)", conn)

            cmdInsert.Parameters.Add(NewDbParameter("message", DbType.String, Nothing, -1))
            cmdInsert.Parameters.Add(NewDbParameter("client", DbType.String, Nothing, -1))

            cmdInsert.Parameters.Add(NewDbParameter("updated_at", DbType.DateTime, Nothing, -1))
            cmdInsert.Parameters.Add(NewDbParameter("created_at", DbType.DateTime, Nothing, -1))

            cmdInsert.Connection = conn
            cmdInsert.Transaction = trans

            cmdInsert.Parameters("message").Value = sLine
            cmdInsert.Parameters("client").Value = sClient
            cmdInsert.Parameters("updated_at").Value = modDatabase.UtcNowForDBInsert()
            cmdInsert.Parameters("created_at").Value = modDatabase.UtcNowForDBInsert()
            cmdInsert.ExecuteNonQuery()

            bReturn = True

        Catch ex As Exception
            AddToAppSpecificDatabaseLog(GetExceptionText(ex, 25),
                                        LOG_TYPE.ERROR, LOG_SOURCE.DESKTOP)
            bReturn = False
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' The lists and the muster id are passed ByRef so the handler can add results across all rows
    ''' of one batch; iMusterIDFinished set above zero triggers MusterActivityFinishedByHttp.
    ''' </summary>
    Public Delegate Function HandleHandheldActivityRecordDelegate(sline As String, ByRef iValidEventsCount As Integer, sClientEndpoint As String,
                                                ByRef lstActivities As List(Of ActivityData),
                                                ByRef lstServerLogs As List(Of LogEntry),
                                                ByRef lstReaderLocations As List(Of ReaderLocationData),
                                                conn As DbConnection,
                                                trans As DbTransaction,
                                                ByRef lstCreatedUsers As List(Of BaseData),
                                                ByRef iMusterIDFinished As Integer) As Boolean

End Class
