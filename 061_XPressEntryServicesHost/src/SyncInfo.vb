' Wraps one kind of data sync: the delegate that does the work, a ScheduleTimer that fires it on
' times parsed from SyncFrequency, and flags that keep runs of this sync from overlapping.
' StartRunning registers timer jobs that call RunSyncNow, and queues a catch-up run with the
' parent manager when a scheduled time has passed since the last successful run. RunSync starts
' RunSyncNow on a background thread. RunSyncNow defers itself to the manager's skipped-sync queue
' while another sync is running, raises status and log events, and drains that queue when done.
' StopRunning disposes the timer and aborts the thread, and RunSynchronousSync calls the delegate
' directly on the caller's thread.
Option Strict Off
Option Explicit On

Imports Ralvaria.DatabaseSync
Imports Ralvaria.Utilities
Imports Ralvaria.Models
Imports System.Threading
Imports Ralvaria.ScheduleTimer
Imports Schedule

Public Class SyncInfo

    Private m_SyncType As modXPEModelDataTypes.SyncType
    Private m_thisSync As SyncDelegate = Nothing


    ''' <summary>
    ''' Prefix for every log message and the thread name; stays "" for a sync type the constructor
    ''' does not match.
    ''' </summary>
    Private m_sSyncName As String = ""
    ''' <summary>
    ''' Parsed by BuildIntervalFromString in StartRunning; empty or "0" means no schedule is set up.
    ''' </summary>
    Public SyncFrequency As String = ""
    Public SyncRunningLock As New Object
    ''' <summary>
    ''' Set only inside RunSyncNow and cleared in its Finally; RunSync and RunSyncNow read it to
    ''' refuse a second concurrent run.
    ''' </summary>
    Public SyncRunning As Boolean = False
    Public parentIDM As IndividualDataManagerWrapper = Nothing
    Public SyncTimer As New ScheduleTimer()
    Public SyncThreadLock As New Object
    Public SyncThread As Threading.Thread = Nothing
    ''' <summary>
    ''' Held in UTC and converted to local time before it is compared with the schedule; advanced
    ''' only when the delegate returns True.
    ''' </summary>
    Public SyncLastRun As DateTime = UtcNowForDBInsert()
    Public Event LoggedEvent(ByVal sMsg As String, ByVal iType As Logging.LOG_TYPE)
    Public Event SyncStatusChange(ByVal sType As modXPEModelDataTypes.SyncType, ByVal bRunning As Boolean, ByVal bUpdateDone As Boolean)
    Sub New(ByVal iSyncType As modXPEModelDataTypes.SyncType, ByVal callingIDM As IndividualDataManagerWrapper, ByVal del As SyncDelegate)
        Me.m_SyncType = iSyncType
        parentIDM = callingIDM
        m_thisSync = del
        Select Case Me.m_SyncType
            Case modXPEModelDataTypes.SyncType.FullSync
                m_sSyncName = "Full Sync"
            Case modXPEModelDataTypes.SyncType.PartialDataSync
                m_sSyncName = "Partial Sync"
            Case modXPEModelDataTypes.SyncType.OccupancySync
                m_sSyncName = "Occupancy Sync"
            Case modXPEModelDataTypes.SyncType.DMActivitySync
                m_sSyncName = "Activity Sync"
            Case modXPEModelDataTypes.SyncType.CUSTOM
                m_sSyncName = "Custom Sync"
            Case modXPEModelDataTypes.SyncType.XPEActivitySync
                m_sSyncName = "Activity Push"
        End Select
        ' StartRunning attaches the same handler again whenever it has to build a new timer after
        ' StopRunning set this one to Nothing.
        AddHandler SyncTimer.Error, AddressOf SyncUpdateTimerError
    End Sub

    Public ReadOnly Property SyncType() As modXPEModelDataTypes.SyncType
        Get
            Return m_SyncType
        End Get
    End Property

    ''' <summary>
    ''' Gives "" for any sync type not listed, so callers get an empty key rather than an exception.
    ''' </summary>
    Public Shared Function GetKeyForLastSyncForSyncType(st As modXPEModelDataTypes.SyncType) As String
        Select Case st
            Case modXPEModelDataTypes.SyncType.FullSync
                Return "data_manager_full_sync_last_run"
            Case modXPEModelDataTypes.SyncType.PartialDataSync
                Return "data_manager_partial_sync_last_run"
            Case modXPEModelDataTypes.SyncType.OccupancySync
                Return "data_manager_occupancy_sync_last_run"
            Case modXPEModelDataTypes.SyncType.DMActivitySync
                Return "data_manager_activity_sync_last_run"
            Case modXPEModelDataTypes.SyncType.CUSTOM
                Return "data_manager_custom_sync_last_run"
            Case modXPEModelDataTypes.SyncType.XPEActivitySync
                Return "data_manager_push_activity_last_run"
        End Select

        Return ""
    End Function


    Private Sub SyncUpdateTimerError(sender As Object, e As Schedule.ExceptionEventArgs)
        RaiseLoggedEvent(m_sSyncName & " Sync Timer Error: " & GetExceptionText(e.Error, 25), Logging.LOG_TYPE.ERROR)
    End Sub

    Public Sub RaiseLoggedEvent(sVal As String, lvl As Logging.LOG_TYPE)
        RaiseEvent LoggedEvent(sVal, lvl)
    End Sub

    ''' <summary>
    ''' Thread creation is serialized by SyncRunningLock; the new thread repeats the running check
    ''' in RunSyncNow before doing any work.
    ''' </summary>
    Public Sub RunSync()
        If SyncRunning Then
            RaiseLoggedEvent(m_sSyncName & " Called but already running", Logging.LOG_TYPE.WARNING)
            Return
        End If

        SyncLock (SyncRunningLock)
            SyncThread = New Thread(AddressOf RunSyncNow)
            SyncThread.IsBackground = True
            SyncThread.Name = m_sSyncName & " Thread"
            SyncThread.Start()
        End SyncLock

    End Sub

    ''' <summary>
    ''' Unlike RunSyncNow, this sets no running flag, raises no status event and leaves SyncLastRun
    ''' unchanged; any exception is swallowed and reported as False.
    ''' </summary>
    Public Function RunSynchronousSync() As Boolean
        Dim bRes As Boolean = False
        Try
            bRes = m_thisSync(parentIDM)
            RaiseLoggedEvent(m_sSyncName & " Finished Running Now : " & Now.ToLongTimeString(), Logging.LOG_TYPE.DEBUG)
        Catch
            bRes = False
        End Try

        Return bRes
    End Function

    Private Sub RunSyncNow()

        ' Re-queues this same method with the manager, so it runs again later through
        ' RunSkippedSyncs instead of being dropped.
        If parentIDM.SynchronousAndOtherSyncRunning(SyncType) Then
            RaiseLoggedEvent(m_sSyncName & " Called but already another sync running. Running " & m_sSyncName & " After Current Sync", Logging.LOG_TYPE.WARNING)
            parentIDM.TryAddSkippedSync(New IndividualDataManagerWrapper.SyncRunDelegate(AddressOf RunSyncNow))
            Return
        End If

        If SyncRunning Then
            RaiseLoggedEvent(m_sSyncName & " Called but already running", Logging.LOG_TYPE.WARNING)
            Return
        End If
        ' After StopRunning the timer is Nothing, so a run started then does not set the flag.
        If Not SyncTimer Is Nothing Then
            SyncLock SyncTimer
                SyncRunning = True
            End SyncLock
        End If

        Dim bRes As Boolean = False
        ' Start is reported as (running, not updated); the matching end event carries the
        ' delegate's result and is raised only when the delegate did not throw.
        RaiseEvent SyncStatusChange(m_SyncType, True, False)
        RaiseLoggedEvent(m_sSyncName & " Running Now : " & Now.ToLongTimeString(), Logging.LOG_TYPE.DEBUG)
        Try
            bRes = m_thisSync(parentIDM)
            RaiseLoggedEvent(m_sSyncName & " Finished Running Now : " & Now.ToLongTimeString(), Logging.LOG_TYPE.DEBUG)
            RaiseEvent SyncStatusChange(m_SyncType, False, bRes)
        Catch ex As System.Threading.ThreadAbortException
            RaiseLoggedEvent(m_sSyncName & " Aborted", Logging.LOG_TYPE.ERROR)
        Catch ex As Exception
            RaiseLoggedEvent("Error in " & m_sSyncName & " : " & GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)
        Finally
            ' Cleared also where StopRunning dropped the timer meanwhile (the manager disabled during this run): else,
            ' enabled again, it never syncs.
            SyncRunning = False
        End Try

        ' A failed run keeps the older timestamp, so the next StartRunning still sees the missed
        ' schedule and queues a catch-up.
        If bRes Then
            SyncLastRun = UtcNowForDBInsert()
        End If
        ' Runs after every attempt, successful or not, so syncs deferred while this one ran get
        ' their turn.
        parentIDM.RunSkippedSyncs()
    End Sub

    Public Sub StartRunning()
        If SyncTimer Is Nothing Then
            SyncTimer = New ScheduleTimer()
            AddHandler SyncTimer.Error, AddressOf SyncUpdateTimerError
        End If
        Dim lsTimes As List(Of ScheduledTime) = Nothing
        If Not String.IsNullOrEmpty(SyncFrequency) AndAlso SyncFrequency <> "0" Then
            lsTimes = BuildIntervalFromString(SyncFrequency)
            Dim bRunNowForMissedRun As Boolean = False
            If lsTimes IsNot Nothing Then
                For Each st As ScheduledTime In lsTimes
                    SyncTimer.AddJob(st, New SyncSubDelegate(AddressOf RunSyncNow))

                    st.NextRunTime(SyncLastRun.ToLocalTime, True)
                    ' If the next time computed from the last successful run is already earlier
                    ' than Now, a scheduled run was missed while the service was not syncing.
                    If st.NextRunTime(SyncLastRun.ToLocalTime, True) < Now Then
                        bRunNowForMissedRun = True
                    End If
                Next
            End If
            SyncTimer.Start()

            If bRunNowForMissedRun Then
                RaiseLoggedEvent("Running " & m_sSyncName & " at Startup", Logging.LOG_TYPE.DEBUG)
                ' The catch-up goes through the manager's queue rather than starting here, so it
                ' waits for any sync already in progress.
                parentIDM.TryAddSkippedSync(New IndividualDataManagerWrapper.SyncRunDelegate(AddressOf RunSyncNow))
            End If
        End If
    End Sub

    ''' <summary>
    ''' The timer is stopped and cleared before the thread is aborted, so no job can start a new run
    ''' during shutdown; StartRunning later builds a fresh timer.
    ''' </summary>
    Public Sub StopRunning()
        If Not SyncTimer Is Nothing Then
            SyncTimer.Stop()
            SyncTimer.ClearJobs()
            SyncTimer.Dispose()
            SyncTimer = Nothing
        End If

        SyncLock SyncThreadLock
            If SyncThread IsNot Nothing Then
                Try
                    SyncThread.Abort()
                Catch ex As Exception
                    'Don't care; we're shutting it down
                End Try
                SyncThread = Nothing
            End If
        End SyncLock

        ' Reported as stopped and not updated even if no run was in progress.
        RaiseEvent SyncStatusChange(m_SyncType, False, False)
    End Sub


    ''' <summary>
    ''' The work of one sync; it receives the parent manager and returns True on success.
    ''' </summary>
    Public Delegate Function SyncDelegate(ByVal sender As Object) As Boolean

    ''' <summary>
    ''' Used as the job callback registered with the timer for each scheduled time.
    ''' </summary>
    Private Delegate Sub SyncSubDelegate()

End Class
