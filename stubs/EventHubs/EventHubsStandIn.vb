' Stand-in for an Azure Event Hub as 035_BluvisionDataManagerPlugin's EventProcessorClient reads it over AMQP (the
' connection string's Endpoint=sb://localhost:<port>;...;UseDevelopmentEmulator=true): the SASL mechanism MSSBCBS,
' put-token on $cbs, the hub's and its partitions' properties on $management, and a receiver on each partition
' (/<hub>/ConsumerGroups/<group>/Partitions/<id>). Its store is each partition's log of events pushed with Push; a
' receiver reads its partition's log from the start (the start position it asks for is not read).
Imports Amqp
Imports Amqp.Framing
Imports Amqp.Listener
Imports Amqp.Types

Public Class cEventHubsStandIn
    Implements IRequestProcessor, IMessageSource

    Private ReadOnly m_sHub As String
    Private ReadOnly m_lstLog As New List(Of Message)
    Private ReadOnly m_dicRead As New Dictionary(Of ListenerLink, Integer)
    Private m_host As ContainerHost

    ' One partition, "0", of hub sHub.
    Public Sub New(sHub As String)
        m_sHub = sHub
    End Sub

    Public Sub Start(iPort As Integer)
        m_host = New ContainerHost(New Address("amqp://localhost:" & iPort))
        m_host.Listeners(0).SASL.EnableMechanism(New Symbol("MSSBCBS"), Sasl.SaslProfile.Anonymous)
        m_host.Open()
        m_host.RegisterRequestProcessor("$cbs", Me)
        m_host.RegisterRequestProcessor("$management", Me)
        m_host.RegisterMessageSource("/" & m_sHub & "/ConsumerGroups/$Default/Partitions/0", Me)
    End Sub

    Public Sub [Stop]()
        m_host.Close()
    End Sub

    ' Appends an event with body sBody to the partition's log, numbered as the hub numbers it.
    Public Sub Push(sBody As String)
        SyncLock m_lstLog
            Dim msg As New Message With {.BodySection = New Data With {.Binary = Text.Encoding.UTF8.GetBytes(sBody)}, .MessageAnnotations = New MessageAnnotations()}
            msg.MessageAnnotations(New Symbol("x-opt-sequence-number")) = CLng(m_lstLog.Count)
            msg.MessageAnnotations(New Symbol("x-opt-offset")) = CStr(m_lstLog.Count)
            msg.MessageAnnotations(New Symbol("x-opt-enqueued-time")) = Date.UtcNow
            m_lstLog.Add(msg)
        End SyncLock
    End Sub

    Private ReadOnly Property Credit As Integer Implements IRequestProcessor.Credit
        Get
            Return 100
        End Get
    End Property

    ' put-token is accepted (202); a READ of com.microsoft:eventhub or com.microsoft:partition answers from the log.
    Private Sub Process(ctx As RequestContext) Implements IRequestProcessor.Process
        Dim ap = ctx.Message.ApplicationProperties
        Dim resp As New Message With {.ApplicationProperties = New ApplicationProperties()}
        resp.ApplicationProperties("status-code") = If(CStr(ap("operation")) = "put-token", 202, 200)
        If CStr(ap("operation")) = "READ" Then
            Dim m As New Map From {{"name", m_sHub}}
            SyncLock m_lstLog
                If CStr(ap("type")) = "com.microsoft:eventhub" Then
                    m("created_at") = Date.UtcNow : m("partition_ids") = {"0"}
                Else
                    m("partition") = "0" : m("begin_sequence_number") = 0L : m("last_enqueued_sequence_number") = CLng(m_lstLog.Count - 1)
                    m("last_enqueued_offset") = CStr(Math.Max(m_lstLog.Count - 1, 0)) : m("last_enqueued_time_utc") = Date.UtcNow : m("is_partition_empty") = m_lstLog.Count = 0
                End If
            End SyncLock
            resp.BodySection = New AmqpValue With {.Value = m}
        End If
        ctx.Complete(resp)
    End Sub

    ' Each receiver gets the log's events in turn, waiting for the next one to be pushed.
    Private Async Function GetMessageAsync(link As ListenerLink) As Task(Of ReceiveContext) Implements IMessageSource.GetMessageAsync
        While True
            SyncLock m_lstLog
                Dim i As Integer = 0
                m_dicRead.TryGetValue(link, i)
                If i < m_lstLog.Count Then
                    m_dicRead(link) = i + 1
                    Return New ReceiveContext(link, m_lstLog(i))
                End If
            End SyncLock
            Await Task.Delay(100)
        End While
        Return Nothing
    End Function

    Private Sub DisposeMessage(rc As ReceiveContext, dc As DispositionContext) Implements IMessageSource.DisposeMessage
        dc.Complete()
    End Sub
End Class
