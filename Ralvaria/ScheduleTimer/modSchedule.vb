Imports Schedule

Namespace ScheduleTimer

    ''' <summary>
    ''' Schedules are stored as text: entries "Base;Value" joined by "|", Base an EventTimeBase name. For BySecond,
    ''' ByMinute and Hourly the value is a number (every N seconds, every N minutes, at minute N of each hour); for
    ''' Daily, Weekly and Monthly it is a TimeSpan offset into the day, the week (from Sunday) or the month.
    ''' </summary>
    Public Module modSchedule

        Public Function BuildIntervalFromString(sInterval As String) As List(Of ScheduledTime)
            If String.IsNullOrWhiteSpace(sInterval) OrElse sInterval = "0" Then Return Nothing
            Dim lst As New List(Of ScheduledTime)
            For Each sEntry As String In sInterval.Split("|"c)
                Dim a As String() = sEntry.Split(";"c)
                Dim eBase As EventTimeBase = CType([Enum].Parse(GetType(EventTimeBase), a(0).Trim(), True), EventTimeBase)
                Dim ts As TimeSpan
                Select Case eBase
                    Case EventTimeBase.BySecond : ts = TimeSpan.FromSeconds(CDbl(a(1)))
                    Case EventTimeBase.ByMinute, EventTimeBase.Hourly : ts = TimeSpan.FromMinutes(CDbl(a(1)))
                    Case Else : ts = TimeSpan.Parse(a(1), Globalization.CultureInfo.InvariantCulture)
                End Select
                lst.Add(New ScheduledTime(eBase, ts))
            Next
            Return lst
        End Function

        ''' <summary>The schedule in words, e.g. "Every 15 seconds" or "Daily at 05:00"; "" for none.</summary>
        Public Function BuildReadableIntervalString(sInterval As String) As String
            Dim lst As List(Of ScheduledTime) = Nothing
            Try
                lst = BuildIntervalFromString(sInterval)
            Catch ex As Exception
                Return sInterval
            End Try
            If lst Is Nothing Then Return ""
            Return String.Join(", ", lst.Select(Function(st) ReadableTime(st)))
        End Function

        Private Function ReadableTime(st As ScheduledTime) As String
            Select Case st.Base
                Case EventTimeBase.BySecond : Return "Every " & st.Offset.TotalSeconds & " seconds"
                Case EventTimeBase.ByMinute : Return "Every " & st.Offset.TotalMinutes & " minutes"
                Case EventTimeBase.Hourly : Return "Hourly at minute " & st.Offset.TotalMinutes
                Case EventTimeBase.Daily : Return "Daily at " & st.Offset.ToString("hh\:mm")
                Case EventTimeBase.Weekly : Return "Weekly on " & CType(st.Offset.Days Mod 7, DayOfWeek).ToString() & " at " & st.Offset.ToString("hh\:mm")
                Case Else : Return "Monthly on day " & (st.Offset.Days + 1) & " at " & st.Offset.ToString("hh\:mm")
            End Select
        End Function

    End Module

End Namespace
