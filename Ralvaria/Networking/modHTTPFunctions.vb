' Blocking HTTP helpers built on HttpWebRequest. NewRequest sets the method, timeout, credentials
' and cookie, and ReadResponse reads the whole body as text. HttpGet and HttpPost combine the two
' and turn every exception into an empty string.
Imports System.Net

Namespace Networking

    Public Module modHTTPFunctions

        Private Function NewRequest(sURL As String, sMethod As String, iTimeoutMs As Integer, sUser As String, sPassword As String, sCookie As String) As HttpWebRequest
            Dim req As HttpWebRequest = CType(WebRequest.Create(sURL), HttpWebRequest)
            req.Method = sMethod
            ' A value of 0 or less leaves HttpWebRequest's default timeout of 100 seconds.
            If iTimeoutMs > 0 Then req.Timeout = iTimeoutMs
            If Not String.IsNullOrEmpty(sUser) Then req.Credentials = New NetworkCredential(sUser, sPassword)
            If Not String.IsNullOrEmpty(sCookie) Then req.Headers(HttpRequestHeader.Cookie) = sCookie
            Return req
        End Function

        Private Function ReadResponse(req As HttpWebRequest) As String
            ' GetResponse throws WebException for error statuses such as 404, so those responses
            ' also end in the callers' empty string.
            Using resp As WebResponse = req.GetResponse(), rdr As New IO.StreamReader(resp.GetResponseStream())
                Return rdr.ReadToEnd()
            End Using
        End Function

        ''' <summary>The body of a GET (with basic credentials and a cookie when given; -1 keeps the default timeout), or "" on failure.</summary>
        Public Function HttpGet(sURL As String, Optional iTimeoutMs As Integer = -1, Optional sUser As String = "", Optional sPassword As String = "", Optional sCookie As String = "") As String
            Try
                Return ReadResponse(NewRequest(sURL, "GET", iTimeoutMs, sUser, sPassword, sCookie))
            Catch ex As Exception
                ' An empty string here cannot be told apart from a successful response with an
                ' empty body.
                Return ""
            End Try
        End Function

        ''' <summary>The body of the answer to a form POST of sData, or "" on failure.</summary>
        Public Function HttpPost(sURL As String, sData As String, Optional iTimeoutMs As Integer = -1) As String
            Try
                Dim req As HttpWebRequest = NewRequest(sURL, "POST", iTimeoutMs, "", "", "")
                req.ContentType = "application/x-www-form-urlencoded"
                Dim ab As Byte() = Text.Encoding.UTF8.GetBytes(If(sData, ""))
                ' The length counts UTF-8 bytes, not characters: "a=é" is 3 characters but 4
                ' bytes.
                req.ContentLength = ab.Length
                Using s As IO.Stream = req.GetRequestStream()
                    s.Write(ab, 0, ab.Length)
                End Using
                Return ReadResponse(req)
            Catch ex As Exception
                Return ""
            End Try
        End Function

    End Module

End Namespace
