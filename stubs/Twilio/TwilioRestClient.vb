' Stands in for the Twilio REST helper library of the 2010-04-01 API (TwilioRestClient, SMSMessage, SmsMessageResult,
' RestException): sends and lists SMS messages over that REST API with HTTP basic authentication, at the address given
' (the cloud API when none is).
Imports System.Net.Http
Imports Newtonsoft.Json.Linq

Namespace Global.Twilio

    Public Class RestException
        Public Property Code As Integer
        Public Property Message As String
        Public Property Status As Integer
    End Class

    Public Class SMSMessage
        Public Property Sid As String
        Public Property AccountSid As String
        Public Property Body As String
        Public Property DateCreated As Date
        Public Property DateSent As Date
        Public Property DateUpdated As Date
        Public Property Direction As String
        Public Property Price As Decimal
        Public Property Status As String
        Public Property [To] As String
        Public Property From As String
        Public Property RestException As RestException

        Friend Shared Function FromJson(o As JObject) As SMSMessage
            Return New SMSMessage With {.Sid = CStr(o("sid")), .AccountSid = CStr(o("account_sid")), .Body = CStr(o("body")),
                .DateCreated = ToDate(o("date_created")), .DateSent = ToDate(o("date_sent")), .DateUpdated = ToDate(o("date_updated")),
                .Direction = CStr(o("direction")), .Price = If(o("price") Is Nothing OrElse o("price").Type = JTokenType.Null, 0D, CDec(o("price"))),
                .Status = CStr(o("status")), .To = CStr(o("to")), .From = CStr(o("from"))}
        End Function

        Private Shared Function ToDate(t As JToken) As Date
            If t Is Nothing OrElse t.Type = JTokenType.Null Then Return Date.MinValue
            Return Date.Parse(CStr(t), Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class SmsMessageResult
        Public Property SMSMessages As New List(Of SMSMessage)
        Public Property RestException As RestException
    End Class

    Public Class TwilioRestClient
        Private ReadOnly m_sAccountSid As String
        Private ReadOnly m_http As HttpClient

        ''' <summary>sBaseUrl: the service's address (the program's twilio_url setting), the cloud API when not given.</summary>
        Public Sub New(accountSid As String, authToken As String, Optional sBaseUrl As String = "https://api.twilio.com")
            m_sAccountSid = accountSid
            m_http = New HttpClient With {.BaseAddress = New Uri(sBaseUrl.TrimEnd("/"c) & "/2010-04-01/Accounts/" & accountSid & "/")}
            m_http.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Basic",
                Convert.ToBase64String(Text.Encoding.ASCII.GetBytes(accountSid & ":" & authToken)))
        End Sub

        Public Function SendSmsMessage(from As String, [to] As String, body As String) As SMSMessage
            Dim content As New FormUrlEncodedContent(New Dictionary(Of String, String) From {{"From", from}, {"To", [to]}, {"Body", body}})
            Dim o As JObject = Nothing
            Dim ex As RestException = Send(m_http.PostAsync("SMS/Messages.json", content).Result, o)
            If ex IsNot Nothing Then Return New SMSMessage With {.RestException = ex}
            Return SMSMessage.FromJson(o)
        End Function

        ''' <summary>Messages sent on or after dateSent (all when Nothing), page pageNumber of count messages.</summary>
        Public Function ListSmsMessages([to] As String, from As String, dateSent As Date?, pageNumber As Integer?, count As Integer?) As SmsMessageResult
            Dim q As New List(Of String)
            If Not String.IsNullOrEmpty([to]) Then q.Add("To=" & Uri.EscapeDataString([to]))
            If Not String.IsNullOrEmpty(from) Then q.Add("From=" & Uri.EscapeDataString(from))
            If dateSent.HasValue AndAlso dateSent.Value <> Date.MinValue Then q.Add("DateSent>=" & dateSent.Value.ToString("yyyy-MM-dd"))
            If pageNumber.HasValue Then q.Add("Page=" & pageNumber.Value)
            If count.HasValue Then q.Add("PageSize=" & count.Value)
            Dim o As JObject = Nothing
            Dim result As New SmsMessageResult
            result.RestException = Send(m_http.GetAsync("SMS/Messages.json?" & String.Join("&", q)).Result, o)
            If result.RestException Is Nothing AndAlso o("sms_messages") IsNot Nothing Then
                For Each m As JObject In o("sms_messages")
                    result.SMSMessages.Add(SMSMessage.FromJson(m))
                Next
            End If
            Return result
        End Function

        Private Shared Function Send(resp As HttpResponseMessage, ByRef o As JObject) As RestException
            o = JObject.Parse(resp.Content.ReadAsStringAsync().Result)
            If resp.IsSuccessStatusCode Then Return Nothing
            Return New RestException With {.Code = CInt(If(o("code"), 0)), .Message = CStr(o("message")), .Status = CInt(resp.StatusCode)}
        End Function
    End Class

End Namespace
