' Works out run times from a base and an offset, and runs delegates at those times. For BySecond
' and ByMinute, NextRunTime snaps to multiples of a span. For the other bases it steps whole
' hours, days, weeks or months from a period start until start plus offset is late enough.
' ScheduleTimer keeps its jobs in a locked list. A 250 ms timer picks the due ones, moves their
' next run forward from now and runs each on the thread pool, reporting exceptions through its
' Error event. Jobs run only between Start and Stop.
Imports System.Threading

Namespace Global.Schedule

    ' BySecond and ByMinute repeat every given span; Hourly, Daily, Weekly and Monthly run at the given offset
    ' into each hour, day, week (from Sunday 00:00) or month (from the 1st, 00:00).
    Public Enum EventTimeBase
        BySecond = 1
        ByMinute = 2
        Hourly = 3
        Daily = 4
        Weekly = 5
        Monthly = 6
    End Enum

    Public Class ScheduledTime
        Public ReadOnly Property Base As EventTimeBase
        Public ReadOnly Property Offset As TimeSpan

        Public Sub New(eBase As EventTimeBase, tsOffset As TimeSpan)
            Base = eBase
            Offset = tsOffset
        End Sub

        ''' <summary>The first run time after dtFrom (or at it, when bIncludeStart).</summary>
        Public Function NextRunTime(dtFrom As DateTime, bIncludeStart As Boolean) As DateTime
            Dim dtStart As DateTime
            Select Case Base
                Case EventTimeBase.BySecond, EventTimeBase.ByMinute
                    ' Spans under one second are raised to one second, so a zero offset cannot
                    ' reach the Mod below. Times snap to multiples of the span counted from
                    ' DateTime.MinValue, not from dtFrom. With 15 s and 10:00:07 the floor is
                    ' 10:00:00, which is past, so the result is 10:00:15.
                    Dim lTicks As Long = Math.Max(Offset.Ticks, TimeSpan.TicksPerSecond)
                    Dim dt As New DateTime(dtFrom.Ticks - dtFrom.Ticks Mod lTicks)
                    ' The floored time is never more than one span behind dtFrom, so one added
                    ' span is enough. An exact hit is returned only when bIncludeStart is set.
                    If dt < dtFrom OrElse (dt = dtFrom AndAlso Not bIncludeStart) Then dt = dt.AddTicks(lTicks)
                    Return dt
                Case EventTimeBase.Hourly : dtStart = dtFrom.Date.AddHours(dtFrom.Hour)
                Case EventTimeBase.Daily : dtStart = dtFrom.Date
                ' DayOfWeek counts Sunday as 0, so this goes back to the Sunday that starts the
                ' week; a Wednesday goes back 3 days.
                Case EventTimeBase.Weekly : dtStart = dtFrom.Date.AddDays(-CInt(dtFrom.DayOfWeek))
                ' Monthly, and any base value without its own case, starts at the 1st of dtFrom's
                ' month.
                Case Else : dtStart = New DateTime(dtFrom.Year, dtFrom.Month, 1)
            End Select
            Dim dtRun As DateTime = dtStart.Add(Offset)
            ' The period advances until start plus offset reaches dtFrom. For Daily 05:00 asked at
            ' 06:00, today's 05:00 is past, so one day is added, giving tomorrow at 05:00.
            While dtRun < dtFrom OrElse (dtRun = dtFrom AndAlso Not bIncludeStart)
                Select Case Base
                    Case EventTimeBase.Hourly : dtStart = dtStart.AddHours(1)
                    Case EventTimeBase.Daily : dtStart = dtStart.AddDays(1)
                    Case EventTimeBase.Weekly : dtStart = dtStart.AddDays(7)
                    ' AddMonths keeps the 1st of each month, so the offset counts from each
                    ' month's start. An offset of 30 days from 1 February in a non-leap year lands
                    ' on 3 March.
                    Case Else : dtStart = dtStart.AddMonths(1)
                End Select
                dtRun = dtStart.Add(Offset)
            End While
            Return dtRun
        End Function
    End Class

    Public Class ExceptionEventArgs
        Inherits EventArgs
        Public ReadOnly Property EventTime As DateTime
        Public ReadOnly Property [Error] As Exception

        Public Sub New(dtEventTime As DateTime, ex As Exception)
            EventTime = dtEventTime
            [Error] = ex
        End Sub
    End Class

    ''' <summary>Runs each job's delegate (with its arguments) on the thread pool at the job's scheduled times.</summary>
    Public Class ScheduleTimer
        Implements IDisposable

        Private Class Job
            Public Time As ScheduledTime
            Public Method As [Delegate]
            Public Args As Object()
            Public NextRun As DateTime
        End Class

        Private ReadOnly m_lstJobs As New List(Of Job)
        Private m_tmr As Timer

        Public Event [Error](sender As Object, e As ExceptionEventArgs)

        Public Sub AddJob(st As ScheduledTime, method As [Delegate], Optional args As Object() = Nothing)
            SyncLock m_lstJobs
                ' The first run is strictly after now, so a job added exactly on a run time waits
                ' for the following one.
                m_lstJobs.Add(New Job With {.Time = st, .Method = method, .Args = args, .NextRun = st.NextRunTime(DateTime.Now, False)})
            End SyncLock
        End Sub

        Public Sub ClearJobs()
            SyncLock m_lstJobs
                m_lstJobs.Clear()
            End SyncLock
        End Sub

        Public Sub Start()
            ' The first tick comes at once and then every 250 ms, so a job runs up to about a
            ' quarter second after its time. A second Start leaves the running timer in place.
            If m_tmr Is Nothing Then m_tmr = New Timer(AddressOf Tick, Nothing, 0, 250)
        End Sub

        Public Sub [Stop]()
            ' Jobs already handed to the thread pool still run after Stop.
            If m_tmr IsNot Nothing Then m_tmr.Dispose()
            m_tmr = Nothing
        End Sub

        Private Sub Tick(state As Object)
            Dim dtNow As DateTime = DateTime.Now
            Dim lstDue As New List(Of Job)
            ' Due jobs are collected under the lock and run outside it, so a slow job neither
            ' holds the list nor blocks AddJob or ClearJobs.
            SyncLock m_lstJobs
                For Each j As Job In m_lstJobs
                    If j.NextRun <= dtNow Then
                        lstDue.Add(j)
                        ' The next run is counted from now, not from the missed time. After a
                        ' stall a job runs once and skips the runs it missed.
                        j.NextRun = j.Time.NextRunTime(dtNow, False)
                    End If
                Next
            End SyncLock
            For Each j As Job In lstDue
                ThreadPool.QueueUserWorkItem(Sub()
                                                 Try
                                                     ' The number and types of Args must match the
                                                     ' delegate's parameters; otherwise DynamicInvoke
                                                     ' throws, which lands in the Catch.
                                                     j.Method.DynamicInvoke(j.Args)
                                                 Catch ex As Exception
                                                     ' DynamicInvoke wraps the method's own exception in
                                                     ' a TargetInvocationException, so the inner one is
                                                     ' reported. The event is raised on a pool thread.
                                                     RaiseEvent [Error](Me, New ExceptionEventArgs(dtNow, If(ex.InnerException, ex)))
                                                 End Try
                                             End Sub)
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
            ' Clearing after Stop means a later Start runs nothing until jobs are added again.
            ClearJobs()
        End Sub
    End Class

End Namespace
