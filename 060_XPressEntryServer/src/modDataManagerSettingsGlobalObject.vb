' Keeps one queue of log messages per data manager, keyed by its Guid, with messages arriving from
' the service. Messages are queued only while the global settings form exists and has a window
' handle, and are dropped otherwise. A Guid.Empty sender is broadcast to every queue that already
' exists. DataManagerLogQueueEvent is a read-only record of sender, text and level.
Imports Ralvaria.Utilities.Logging
Imports System.Collections.Concurrent
Imports Ralvaria.Models.XPressEntry.Ncs400

Public Module modDataManagerSettingsGlobalObject
    ''' <summary>
    ''' Concurrent collections allow one thread to enqueue while another reads the same queue.
    ''' </summary>
    Public g_dicDMLogQueue As New ConcurrentDictionary(Of Guid, ConcurrentQueue(Of DataManagerLogQueueEvent))

    Public Sub DataManagerLoggedEventFromService(ByVal DMGuid As Guid, ByVal sEvent As String, ByVal lvl As LOG_TYPE)
        If g_frmSettingsReference IsNot Nothing AndAlso g_frmSettingsReference.IsHandleCreated Then


            ' A broadcast reaches only the queues already present, so with none registered the
            ' message is lost, and each copy keeps Guid.Empty as its DMGuid.
            If DMGuid.Equals(Guid.Empty) Then
                'send to all
                For Each gGuid In g_dicDMLogQueue.Keys
                    AddQueueMessage(gGuid, New DataManagerLogQueueEvent(DMGuid, sEvent, lvl))
                Next
            Else
                AddQueueMessage(DMGuid, New DataManagerLogQueueEvent(DMGuid, sEvent, lvl))
            End If
        End If


    End Sub
    Private Sub AddQueueMessage(guid As Guid, evt As DataManagerLogQueueEvent)
        ' GetOrAdd creates the queue on the first message for a Guid, so the factory may run more
        ' than once under a race, but only one queue is stored.
        g_dicDMLogQueue.GetOrAdd(guid, Function(k) New ConcurrentQueue(Of DataManagerLogQueueEvent)).Enqueue(evt)
    End Sub

    Public Class DataManagerLogQueueEvent

        Public ReadOnly Property Lvl As LOG_TYPE
            Get
                Return m_lvl
            End Get
        End Property

        Public ReadOnly Property SEvent As String
            Get
                Return m_sEvent
            End Get
        End Property

        Public ReadOnly Property DMGuid As Guid
            Get
                Return m_DMGuid
            End Get
        End Property

        Private m_DMGuid As Guid
        Private m_sEvent As String
        Private m_lvl As LOG_TYPE
        Public Overrides Function ToString() As String
            ' The result is the level name, then ": ", then the message text.
            Return Lvl.ToString & ": " & SEvent
        End Function
        ''' <summary>
        ''' The fields are set only here and exposed through getters alone, so an event never
        ''' changes after it is created.
        ''' </summary>
        Sub New(DMGuid As Guid, sEvent As String, lvl As LOG_TYPE)
            Me.m_DMGuid = DMGuid
            Me.m_sEvent = sEvent
            Me.m_lvl = lvl
        End Sub
    End Class
End Module
