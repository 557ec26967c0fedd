Imports System.Collections.Concurrent
Imports System.Threading
Imports Ralvaria.Models

''' <summary>
''' Keeps one entry per reader id for the life of the service. Callers change these entries in place
''' and set update_needed, and a batch copies the flagged ones, writes them in one call and passes
''' the written list to listeners.
''' </summary>
Public Class ReaderStatusManager
    'Manages reader status changes with batching.

    Private ReadOnly _pendingUpdates As New ConcurrentDictionary(Of Integer, ReaderStatusData)
    Private _repository As IReaderStatusDBUpdate
    ''' <summary>
    ''' A count of 1 lets only one ProcessBatchAsync run at a time. Later calls do not wait for it;
    ''' they return at once.
    ''' </summary>
    Private ReadOnly _batchProcessingSemaphore As New SemaphoreSlim(1, 1)
    Private ReadOnly _batchTimer As Timer
    Private ReadOnly _batchInterval As TimeSpan = TimeSpan.FromMilliseconds(100) ' 100ms batching window
    Private _batchProcessingScheduled As Boolean = False

    Private _logger As Ralvaria.Utilities.Logging.WriteLogDelegate = Nothing

    Public Event ReaderStatusUpdated(lst As List(Of ReaderStatusData))

    Public Sub New(wld As Ralvaria.Utilities.Logging.WriteLogDelegate, sConnString As String)

        _logger = wld
        _repository = New ReaderRepository(sConnString)

        'load the reeders from database
        Dim lst As List(Of ReaderStatusData) = _repository.GetAllReaderStatus()
        If lst IsNot Nothing Then
            For Each rd As ReaderStatusData In lst
                ' If the table returns an id twice, the later row replaces the earlier one.
                _pendingUpdates.AddOrUpdate(rd.id, rd, Function(k, v) rd)
            Next
        End If

        '' Setup batch processing timer
        _batchTimer = New Timer(AddressOf ProcessBatchCallback, Nothing, Timeout.Infinite, Timeout.Infinite)

    End Sub
    Public Function GetReaderStatus(iReaderID As Integer) As ReaderStatusData
        ' Returns the shared live entry, not a copy. An unknown id adds a blank entry that holds
        ' only the id, and that entry stays in the dictionary.
        Return _pendingUpdates.GetOrAdd(iReaderID, Function(id) New ReaderStatusData() With {.id = id})
    End Function
    Public Sub ReaderConnected(readerId As Integer, isOnline As Boolean, Optional ipAddress As String = Nothing)
        Dim readerData As ReaderStatusData = _pendingUpdates.GetOrAdd(readerId, Function(id) New ReaderStatusData() With {.id = id})

        ' Update immediate status properties
        readerData.is_online = isOnline
        ' A null or empty address keeps the address already stored.
        If Not String.IsNullOrEmpty(ipAddress) Then
            readerData.last_ip_address = ipAddress
        End If
        readerData.update_needed = True

        ' Schedule batch processing
        ScheduleBatchProcessing()
    End Sub
    Public Sub ReaderStatusChanged(readerId As Integer, version As String, Optional ipAddress As String = Nothing)

        Dim readerData As ReaderStatusData = _pendingUpdates.GetOrAdd(readerId, Function(id) New ReaderStatusData() With {.id = id})

        ' Update immediate status properties
        readerData.last_sync_version = version
        readerData.last_synced_at = DateTime.UtcNow()
        ' Unlike ReaderConnected, Nothing here overwrites the stored address.
        readerData.last_ip_address = ipAddress
        readerData.update_needed = True

        ' Schedule batch processing
        ScheduleBatchProcessing()
    End Sub
    Private Sub RaiseReadersUpdated(lst As List(Of ReaderStatusData))

        ' Listeners are not called for Nothing or for an empty list.
        If lst IsNot Nothing AndAlso lst.Count > 0 Then
            RaiseEvent ReaderStatusUpdated(lst)
        End If

    End Sub
    Private Sub ScheduleBatchProcessing()

        ' If there's already a pending batch process scheduled, don't schedule another
        If Interlocked.CompareExchange(_batchProcessingScheduled, 1, 0) = 0 Then
            ' This is the first update in a potential new batch, schedule processing
            Task.Run(Function() ProcessBatchAsync())
        End If

        ' Mark that we have a pending update 
        Interlocked.Exchange(_batchProcessingScheduled, 1)

    End Sub
    ''' <summary>
    ''' This runs only when _batchTimer fires. The timer is created with Timeout.Infinite for both
    ''' due time and period.
    ''' </summary>
    Private Sub ProcessBatchCallback(state As Object)
        Task.Run(Function() ProcessBatchAsync())
    End Sub

    ''' <summary>
    ''' A call that finds a batch already running returns at once. Flagged entries stay flagged, and
    ''' the running batch's Finally picks them up.
    ''' </summary>
    Private Async Function ProcessBatchAsync() As Task
        ' Use semaphore to ensure only one batch process runs at a time
        If Not Await Me._batchProcessingSemaphore.WaitAsync(0) Then
            ' Another batch process is already running, exit this call
            Return
        End If

        Dim lst As List(Of ReaderStatusData) = Nothing
        ' The flag is reset before the scan, so an update that arrives during the scan schedules
        ' another run.
        Try
            ' No need for delay as we're already timed by the timer/immediate scheduling

            ' Reset the scheduling flag before we collect updates
            Interlocked.Exchange(_batchProcessingScheduled, 0)

            ' Copy current updates to process
            Dim updates As New List(Of ReaderStatusData)

            lst = New List(Of ReaderStatusData)

            For Each kvp In Me._pendingUpdates
                If kvp.Value.update_needed Then
                    ' The write and the event use these snapshots, so later changes by callers to
                    ' the live entries do not alter the batch.
                    ' Cleared before copying, so the next scan skips this entry unless a caller flags
                    ' it again.
                    kvp.Value.update_needed = False
                    updates.Add(New ReaderStatusData() With {
                    .id = kvp.Value.id,
                    .is_online = kvp.Value.is_online,
                    .last_sync_version = kvp.Value.last_sync_version,
                    .last_synced_at = kvp.Value.last_synced_at,
                    .last_ip_address = kvp.Value.last_ip_address
                    })
                End If
            Next

            ' Process the batch if we have updates
            If updates.Count > 0 Then
                _logger("Batch processing " & updates.Count & " reader_status updates", Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION, Ralvaria.Utilities.Logging.LOG_SOURCE.Service)

                lst = Await Me._repository.BatchUpdateReaderStatusAsync(updates)

                'send notificationa
                Await Task.Run(Sub() RaiseReadersUpdated(lst))

            End If

        Finally
            ' Release the semaphore so future batch processes can run
            Me._batchProcessingSemaphore.Release()

            ' If new updates came in while we were processing, schedule another batch
            If Me._pendingUpdates.Values.Any(Function(r) r.update_needed) OrElse Interlocked.CompareExchange(_batchProcessingScheduled, 0, 0) <> 0 Then
                ' Started after the semaphore is released, so the new call can acquire it instead
                ' of returning at once.
                Task.Run(Function() ProcessBatchAsync())
            End If
        End Try
    End Function
    Public Sub Dispose()
        ' Dispose the timer when done
        _batchTimer?.Dispose()
        _repository = Nothing
    End Sub

End Class
