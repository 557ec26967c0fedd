' The HttpListener loop shared by the plain-HTTP REST stand-ins (linked into their projects): it takes each request's
' body, asks the stand-in's Answer under the lock of its JSON store and writes the reply. An Integer answer is the
' status (no body), Byte() goes out as it is, text or JSON as application/json; Nothing with no status set is 404.
Imports System.Net
Imports Newtonsoft.Json.Linq

Public MustInherit Class cStandInHttpListener
    Public ReadOnly Store As JObject
    Private m_listener As HttpListener
    Private ReadOnly m_bJson As Boolean
    Protected m_sHosts As String() = {"localhost"}

    ' bJson: every reply says application/json, an empty one too.
    Public Sub New(store As JObject, Optional bJson As Boolean = False)
        Me.Store = store
        m_bJson = bJson
    End Sub

    Protected MustOverride Function Answer(req As HttpListenerRequest, resp As HttpListenerResponse, sBody As String, ByRef iStatus As Integer) As Object

    Public Sub Start(iPort As Integer)
        m_listener = New HttpListener
        For Each sHost In m_sHosts
            m_listener.Prefixes.Add("http://" & sHost & ":" & iPort & "/")
        Next
        m_listener.Start()
        m_listener.BeginGetContext(AddressOf OnRequest, Nothing)
    End Sub

    Public Overridable Sub [Stop]()
        m_listener?.Close()
    End Sub

    Private Sub OnRequest(ar As IAsyncResult)
        Dim ctx As HttpListenerContext
        Try
            ctx = m_listener.EndGetContext(ar)
            m_listener.BeginGetContext(AddressOf OnRequest, Nothing)
        Catch ex As Exception
            Return
        End Try
        Dim iStatus As Integer = 200, ans As Object
        Dim sBody = New IO.StreamReader(ctx.Request.InputStream).ReadToEnd()
        SyncLock Store
            ans = Answer(ctx.Request, ctx.Response, sBody, iStatus)
        End SyncLock
        If ans Is Nothing AndAlso iStatus = 200 Then iStatus = 404
        If TypeOf ans Is Integer Then iStatus = ans : ans = Nothing
        Dim body As Byte() = If(TypeOf ans Is Byte(), ans, Text.Encoding.UTF8.GetBytes(If(ans?.ToString(), "")))
        If m_bJson OrElse Not (ans Is Nothing OrElse TypeOf ans Is Byte()) Then ctx.Response.ContentType = "application/json"
        ctx.Response.StatusCode = iStatus
        ctx.Response.OutputStream.Write(body, 0, body.Length)
        ctx.Response.Close()
    End Sub
End Class
