' Stand-in for the Freedom board that 038_S2DataManagerPlugin posts Wiegand reads to in Freedom mode (readers'
' freedom_ip/freedom_port/freedom_key): GET /random hands out a nonce; POST /send_wiegand takes "auth=<XTEA hex>" of
' "r=<n>&random=<nonce>&direction=entry|exit&wiegand=<hex>" under the board's key, keeps the read and answers
' "badge=<wiegand>,relay=<1 if the wiegand is granted, else 0>,"; a text it cannot read gives "badge=,relay=0,", a
' stale nonce "error". Store (JSON): {"key", "granted": [wiegand], "reads": ["direction wiegand"]}.
Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Ralvaria.Encryption.XTeaCrypto
Imports Ralvaria.Utilities

Public Class cFreedomBoardStandIn
    Inherits cStandInHttpListener
    Private m_sNonce As String = ""

    Public Sub New(sKey As String)
        MyBase.New(New JObject From {{"key", sKey}, {"granted", New JArray}, {"reads", New JArray}})
    End Sub

    Protected Overrides Function Answer(req As HttpListenerRequest, resp As HttpListenerResponse, sBody As String, ByRef iStatus As Integer) As Object
        If req.Url.AbsolutePath = "/random" Then
            m_sNonce = Guid.NewGuid().ToString("N").Substring(0, 8)
            Return m_sNonce
        ElseIf req.Url.AbsolutePath <> "/send_wiegand" Then
            Return Nothing
        End If
        Dim sText As String = ""
        Try
            sText = New XTea().decrypt(Web.HttpUtility.ParseQueryString(sBody)("auth"), modByteFunctions.strAsHexString(Store("key")), True)
        Catch ex As Exception
        End Try
        Dim q = Web.HttpUtility.ParseQueryString(sText)
        If String.IsNullOrEmpty(q("wiegand")) Then Return "badge=,relay=0,"
        If q("random") <> m_sNonce Then Return "error: stale random"
        m_sNonce = ""
        CType(Store("reads"), JArray).Add(q("direction") & " " & q("wiegand"))
        Return "badge=" & q("wiegand") & ",relay=" & If(Store("granted").Values(Of String).Contains(q("wiegand")), "1", "0") & ","
    End Function
End Class
