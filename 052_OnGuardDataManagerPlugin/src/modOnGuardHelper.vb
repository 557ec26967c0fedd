Imports System.Collections.Concurrent
Imports System.Runtime.CompilerServices

Public Module modOnGuardHelper

    ' ConcurrentQueue(Of T).Clear of newer frameworks: empties the queue.
    <Extension()>
    Public Sub Clear(Of T)(q As ConcurrentQueue(Of T))
        Dim o As T
        While q.TryDequeue(o)
        End While
    End Sub

End Module
