' Stands in for the access-control server's data-change service that 054 and 006 watch: the ASP.NET Core SignalR hub
' /PWDataService on a port of its own (the plug-ins' signalr_data_change_port; cStandInCoreHub linked beside this file).
' A client invokes Subscribe with its filter {UserName, Tables}; each change of a record given to Changed goes as a list of
' one AuditLog {TableName, Key1, Operation, AuditTime} to the clients whose filter names "AuditLog", as OnAuditLogDataChange.
Imports System.Net
Imports Newtonsoft.Json.Linq

Public Class cPWDataService
    Inherits cStandInHttpListener
    Private ReadOnly m_hub As cStandInCoreHub

    Public Sub New()
        MyBase.New(New JObject From {{"subscriptions", New JObject}}) ' connection token -> its filter
        m_hub = New cStandInCoreHub(Store)
        m_hub.Invoked = Sub(sId, sTarget, args)
                            If sTarget = "Subscribe" Then Store("subscriptions")(sId) = args(0)
                        End Sub
    End Sub

    Protected Overrides Function Answer(req As HttpListenerRequest, resp As HttpListenerResponse, sBody As String, ByRef iStatus As Integer) As Object
        If Not req.Url.AbsolutePath.StartsWith("/PWDataService") Then Return 404
        Return m_hub.Answer(req, sBody)
    End Function

    ' A record of sTable changed (iOperation 2) or was removed (4). sKey1 is its id as the API shows it; an id of the form
    ' 0x<hex> is a binary key, which the audit log gives as its bytes, one character each.
    Public Sub Changed(sTable As String, sKey1 As String, Optional iOperation As Integer = 2)
        If sKey1.StartsWith("0x") Then sKey1 = String.Concat(Enumerable.Range(0, sKey1.Length \ 2 - 1).Select(Function(i) ChrW(Convert.ToByte(sKey1.Substring(2 + 2 * i, 2), 16))))
        Dim jLog As New JObject From {{"tableName", sTable}, {"key1", sKey1}, {"operation", iOperation}, {"auditTime", Date.UtcNow.ToString("s")}}
        SyncLock Store
            Dim lstIds = CType(Store("subscriptions"), JObject).Properties().Where(Function(p) If(CType(p.Value, JObject).GetValue("tables", StringComparison.OrdinalIgnoreCase), New JArray).Any(Function(t) CStr(t) = "AuditLog")).Select(Function(p) p.Name).ToList()
            m_hub.Push("OnAuditLogDataChange", New JArray From {New JArray(jLog)}, lstIds)
        End SyncLock
    End Sub
End Class
