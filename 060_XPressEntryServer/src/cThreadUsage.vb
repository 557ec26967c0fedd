' Measures how much CPU each thread of the current process uses over a sampling interval, then
' attaches ClrMD to the same process to add managed thread IDs and stack frames.
' GetListOfThreadInfo records each OS thread's processor time, sleeps for iSeconds, works out each
' thread's share of that interval, then matches CLR threads to the list by OS thread ID.
' ThreadInfo holds the result for one thread and turns its frames into text.
Imports System.Threading
Imports System.Diagnostics
Imports System.Security
Imports Microsoft.Diagnostics.Runtime


Public Class cThreadUsage
   Public Shared Function GetListOfThreadInfo(iSeconds As Integer) As List(Of ThreadInfo)
      Dim pc As New PerformanceCounter("Process", "% Processor Time", "_Total")
      Dim threadCollection As ProcessThreadCollection = Process.GetProcessById(Process.GetCurrentProcess.Id).Threads
      Dim lThreadInfos As New List(Of ThreadInfo)
      ' A thread that throws while being read, for example because it has already exited, is never
      ' added to the list.
      For idx As Integer = 0 To threadCollection.Count - 1
         Try
            Dim pthread As ProcessThread = threadCollection(idx)
            Dim ti As New ThreadInfo
            ti.OldCpuUsage = pthread.TotalProcessorTime.TotalMilliseconds
            ti.OSThreadID = pthread.Id
            lThreadInfos.Add(ti)


         Catch ex As Exception

         End Try
      Next
      pc.NextValue()
      ' allow for iSeconds seconds between samples if you want a better estimate of performance
      Thread.Sleep(1000 * iSeconds)
      Dim dTotalPercent As Long = pc.NextValue()
      pc.Dispose()
      ' This pass reuses the thread collection captured before the sleep, so threads started
      ' during the interval are never sampled.
      For idx As Integer = 0 To threadCollection.Count - 1
         Try
            Dim pthread As ProcessThread = threadCollection(idx)
            For iList As Integer = 0 To lThreadInfos.Count - 1
               Dim ti As ThreadInfo = lThreadInfos(iList)
               ' OSThreadID is stored as a String, so this match depends on VB converting between
               ' the string and the integer ID.
               If ti.OSThreadID = pthread.Id Then
                  ' Uses the thread's CPU time during the sampled interval: 1500 ms over a 3000 ms
                  ' interval gives 50.00. An interval of 0 makes Convert.ToDecimal throw,
                  ' so the catch leaves that thread's percentage at 0.
                  ti.CpuPercentage = Decimal.Round(Convert.ToDecimal((pthread.TotalProcessorTime.TotalMilliseconds - ti.OldCpuUsage) * 100 / (1000.0 * iSeconds)), 2)
                  ti.CpuUsage = pthread.TotalProcessorTime.TotalMilliseconds
                  lThreadInfos(iList) = ti

               End If
            Next
         Catch ex As Exception

         End Try
      Next
      ' Attaches passively with a 5000 ms timeout and inspects only the first CLR runtime found.
      ' Native threads that the CLR does not know keep no stack or managed ID.
      Using dataTarget As DataTarget = DataTarget.AttachToProcess(Process.GetCurrentProcess.Id, 5000, AttachFlag.Passive)
         Dim runtime As ClrRuntime = dataTarget.ClrVersions(0).CreateRuntime()

         For Each t As ClrThread In runtime.Threads

            For iList As Integer = 0 To lThreadInfos.Count - 1
               Dim ti As ThreadInfo = lThreadInfos(iList)
               If ti.OSThreadID = t.OSThreadId Then
                  If t.StackTrace Is Nothing Then
                     ti.sErr = "Empty StackTrace"
                  End If

                  ' Stored even when it is Nothing, which GetStackTraceString reports as
                  ' unavailable.
                  ti.StackInfo = t.StackTrace
                  ti.ManagedThreadID = t.ManagedThreadId
                  lThreadInfos(iList) = ti
               End If
            Next iList
         Next
      End Using
      Return lThreadInfos
   End Function
End Class

Public Class ThreadInfo
   Public OSThreadID As String
   Public ManagedThreadID As String
   Public CpuUsage As Decimal
   Public OldCpuUsage As Decimal
   Public CpuPercentage As Decimal
   Public StackInfo As IList(Of ClrStackFrame)
   Public sErr As String
   ''' <summary>
   ''' If enumerating the frames throws, the text appended before the failure is still returned.
   ''' </summary>
   Public Function GetStackTraceString() As String
      Dim sb = New System.Text.StringBuilder()
      Try
         If StackInfo IsNot Nothing Then
            sb.AppendLine("---Calling Functions---------------------------")


            For Each frame As ClrStackFrame In StackInfo
               sb.AppendLine(frame.DisplayString)
            Next frame
         Else
            sb.AppendLine("No StackTrace Available for this Thread")
         End If
      Catch ex As Exception

      End Try
      Return sb.ToString()
   End Function
End Class
