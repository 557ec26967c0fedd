' Stands in for the access-control server's live event service that 054 and 006 watch: the SignalR 2 hub
' "PWEventService" at <url>/pwevents/signalr (cStandInHub, beside the stand-in that links this file). A client calls
' subscribe/unsubscribe; each event it is given (PushEvent, a PwEvent as JSON, kept in Events) goes to the subscribers
' as onProwatchEvent.
Imports Newtonsoft.Json.Linq

Public Class cPWEventsHub
    Public ReadOnly Events As New JArray
    Private ReadOnly m_hub As New cStandInHub

    ' sBaseUrl: http://<host>:<port>/ of the events service.
    Public Sub Start(sBaseUrl As String)
        m_hub.Start(sBaseUrl & "pwevents/signalr/")
    End Sub

    Public Sub [Stop]()
        m_hub.Stop()
    End Sub

    Public Sub PushEvent(jEvent As JObject)
        SyncLock Events
            Events.Add(jEvent)
        End SyncLock
        m_hub.Push(Of PWEventService)("subscribers", "onProwatchEvent", jEvent)
    End Sub
End Class

Public Class PWEventService
    Inherits cSubscribersHub
End Class
