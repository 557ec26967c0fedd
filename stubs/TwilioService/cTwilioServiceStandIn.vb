' Stand-in for the Twilio SMS REST service (2010-04-01 API) that stubs/Twilio's client calls at the program's twilio_url
' setting (http://localhost or 127.0.0.1:<port>): under /2010-04-01/Accounts/<sid>/ with HTTP basic authentication
' (account sid and auth token), POST SMS/Messages.json (From, To, Body) keeps the message as sent, GET SMS/Messages.json
' lists the messages (To, From, DateSent>=yyyy-MM-dd, Page from 0, PageSize). It answers from its store: {"accounts":
' [{"sid", "auth_token"}], "messages": [...]} in the API's fields; replies from phones are messages in the store (seed
' file, or added to Store).
Imports System.Net
Imports Newtonsoft.Json.Linq

Public Class cTwilioServiceStandIn
    Inherits cStandInHttpListener

    Public Sub New(store As JObject)
        MyBase.New(store, True)
        m_sHosts = {"localhost", "127.0.0.1"}
        For Each s In {"accounts", "messages"}
            If store(s) Is Nothing Then store(s) = New JArray
        Next
    End Sub

    Private Shared Function Fault(ByRef iStatus As Integer, iHttp As Integer, iCode As Integer, sMsg As String) As JObject
        iStatus = iHttp
        Return New JObject From {{"code", iCode}, {"message", sMsg}, {"status", iHttp}}
    End Function

    Protected Overrides Function Answer(req As HttpListenerRequest, resp As HttpListenerResponse, sBody As String, ByRef iStatus As Integer) As Object
        Dim asPath = req.Url.AbsolutePath.Trim("/"c).Split("/"c)
        If asPath.Length <> 5 OrElse asPath(0) <> "2010-04-01" OrElse asPath(1) <> "Accounts" OrElse asPath(3) <> "SMS" OrElse asPath(4) <> "Messages.json" Then Return Fault(iStatus, 404, 20404, "The requested resource was not found")
        Dim sSid = asPath(2)
        Dim acct = Store("accounts").FirstOrDefault(Function(a) CStr(a("sid")) = sSid AndAlso
            req.Headers("Authorization") = "Basic " & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes(sSid & ":" & CStr(a("auth_token")))))
        If acct Is Nothing Then Return Fault(iStatus, 401, 20003, "Authenticate")
        Dim msgs = Store("messages").Where(Function(m) CStr(m("account_sid")) = sSid)
        If req.HttpMethod = "POST" Then
            Dim form = Web.HttpUtility.ParseQueryString(sBody)
            For Each sField In {"To", "From", "Body"}
                If String.IsNullOrEmpty(form(sField)) Then Return Fault(iStatus, 400, 21604, "A '" & sField & "' is required.")
            Next
            Dim sNow = Date.UtcNow.ToString("ddd, dd MMM yyyy HH:mm:ss +0000", Globalization.CultureInfo.InvariantCulture)
            Dim msg As New JObject From {{"sid", "SM" & Guid.NewGuid().ToString("N")}, {"account_sid", sSid}, {"to", form("To")}, {"from", form("From")}, {"body", form("Body")},
                {"status", "sent"}, {"direction", "outbound-api"}, {"date_created", sNow}, {"date_sent", sNow}, {"date_updated", sNow}, {"price", Nothing}}
            CType(Store("messages"), JArray).Add(msg)
            iStatus = 201
            Return msg
        End If
        Dim q = req.QueryString
        If Not String.IsNullOrEmpty(q("To")) Then msgs = msgs.Where(Function(m) CStr(m("to")) = q("To"))
        If Not String.IsNullOrEmpty(q("From")) Then msgs = msgs.Where(Function(m) CStr(m("from")) = q("From"))
        If Not String.IsNullOrEmpty(q("DateSent>")) Then msgs = msgs.Where(Function(m) Date.Parse(CStr(m("date_sent")), Globalization.CultureInfo.InvariantCulture).ToUniversalTime().Date >= Date.Parse(q("DateSent>")))
        Dim iPage = If(q("Page"), "0"), iSize = If(q("PageSize"), "50")
        Return New JObject From {{"page", CInt(iPage)}, {"page_size", CInt(iSize)}, {"sms_messages", New JArray(msgs.Skip(CInt(iPage) * CInt(iSize)).Take(CInt(iSize)))}}
    End Function

    ' TwilioServiceStandIn.exe <port> [seed.json]: serves until Enter.
    Public Shared Sub Main(args As String())
        Dim host As New cTwilioServiceStandIn(JObject.Parse(If(args.Length > 1, IO.File.ReadAllText(args(1)), "{}")))
        host.Start(CInt(args(0)))
        Console.WriteLine("Twilio stand-in on http://localhost:" & args(0) & "/2010-04-01 ; Enter stops it")
        Console.ReadLine()
        host.Stop()
    End Sub
End Class
