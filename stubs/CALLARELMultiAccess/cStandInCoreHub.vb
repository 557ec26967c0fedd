' Stands in for the server side of an ASP.NET Core SignalR hub, as the ASP.NET Core SignalR client (8.0.34) joins it:
' the JSON hub protocol on the long-polling transport (POST <hub>/negotiate, GET polls, POST sends, DELETE closes),
' answered from a cStandInHttpListener's Answer under the lock it holds (its store). Linked by the stand-ins with such
' a hub. Each invocation a client sends goes to Invoked and is completed; Push sends a message to the clients.
Imports System.Net
Imports Newtonsoft.Json.Linq

Public Class cStandInCoreHub
    Private ReadOnly m_lock As Object
    Private ReadOnly m_setOpen As New HashSet(Of String) ' negotiated connection tokens
    Private ReadOnly m_dicPolls As New Dictionary(Of String, Text.StringBuilder) ' token after its handshake -> frames not yet polled
    Public Invoked As Action(Of String, String, JArray) ' (connection token, target, arguments), under the lock

    ' lockObj: what the listener locks while it answers.
    Public Sub New(lockObj As Object)
        m_lock = lockObj
    End Sub

    ' Runs under the lock; a poll waits on it (released) up to 10 s for frames.
    Public Function Answer(req As HttpListenerRequest, sBody As String) As Object
        Dim sId = req.QueryString("id")
        If req.Url.AbsolutePath.EndsWith("/negotiate") Then
            sId = Guid.NewGuid().ToString("N")
            m_setOpen.Add(sId)
            Return New JObject From {{"negotiateVersion", 1}, {"connectionId", sId}, {"connectionToken", sId},
                {"availableTransports", New JArray(New JObject From {{"transport", "LongPolling"}, {"transferFormats", New JArray("Text")}})}}
        End If
        If sId Is Nothing OrElse Not m_setOpen.Contains(sId) Then Return 404
        Select Case req.HttpMethod
            Case "DELETE"
                m_setOpen.Remove(sId) : m_dicPolls.Remove(sId)
                Threading.Monitor.PulseAll(m_lock)
                Return 202
            Case "POST" ' the handshake is answered, invocations are passed on and completed; pings and other frames are taken
                For Each sFrame In sBody.Split(ChrW(&H1E)).Where(Function(s) s.Trim() <> "")
                    Dim j = JObject.Parse(sFrame)
                    If j("protocol") IsNot Nothing Then
                        m_dicPolls(sId) = New Text.StringBuilder(Frame(New JObject))
                    ElseIf CInt(j("type")) = 1 Then
                        Invoked?.Invoke(sId, CStr(j("target")), CType(j("arguments"), JArray))
                        If j("invocationId") IsNot Nothing AndAlso m_dicPolls.ContainsKey(sId) Then m_dicPolls(sId).Append(Frame(New JObject From {{"type", 3}, {"invocationId", j("invocationId")}}))
                    End If
                Next
                Threading.Monitor.PulseAll(m_lock)
                Return ""
        End Select
        If Not m_dicPolls.ContainsKey(sId) Then Return "" ' polls before the handshake end at once
        Dim dtEnd = Date.UtcNow.AddSeconds(10)
        While m_setOpen.Contains(sId) AndAlso m_dicPolls(sId).Length = 0 AndAlso Date.UtcNow < dtEnd
            Threading.Monitor.Wait(m_lock, 500)
        End While
        If Not m_setOpen.Contains(sId) Then Return 204
        Dim sFrames = m_dicPolls(sId).ToString()
        m_dicPolls(sId).Clear()
        Return Text.Encoding.UTF8.GetBytes(sFrames)
    End Function

    Private Shared Function Frame(j As JObject) As String
        Return j.ToString(Newtonsoft.Json.Formatting.None) & ChrW(&H1E)
    End Function

    ' Sends the message sTarget(args) to the connections given (to every one that has shaken hands when Nothing).
    Public Sub Push(sTarget As String, args As JArray, Optional ids As ICollection(Of String) = Nothing)
        Dim sFrame = Frame(New JObject From {{"type", 1}, {"target", sTarget}, {"arguments", args}})
        SyncLock m_lock
            For Each kv In m_dicPolls
                If ids Is Nothing OrElse ids.Contains(kv.Key) Then kv.Value.Append(sFrame)
            Next
            Threading.Monitor.PulseAll(m_lock)
        End SyncLock
    End Sub
End Class
