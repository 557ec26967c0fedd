' Hosts a WCF web service that forwards every GET and POST path to one shared callback, and also
' serves a favicon. The constructor stores the callback, icon and logger in shared fields, so
' every service instance uses what the last constructor call supplied. StartHost builds one shared
' ServiceHost with an optional HTTP endpoint and an optional HTTPS endpoint on the same base path,
' opens it, and returns Nothing if opening fails. StopHost tears the host down. PostOrGet is a
' sample callback that echoes the route, query and body back as HTML.
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.ServiceModel.Description
Imports System.IO
Imports System.Text
Imports System.IdentityModel.Selectors
Imports System.Security.Cryptography.X509Certificates
Imports Ralvaria.Utilities

<ServiceContract(),
ServiceBehavior(AddressFilterMode:=AddressFilterMode.Any, InstanceContextMode:=InstanceContextMode.PerSession, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class cXPEWebService

    ''' <summary>
    ''' Only one host exists per process: StartHost replaces it and StopHost clears it.
    ''' </summary>
    Private Shared XPEWebServiceHost As ServiceHost = Nothing

    ''' <summary>
    ''' Both catch-all operations hand the captured path to this delegate, and return Nothing while
    ''' it is unset.
    ''' </summary>
    Public Shared udfPostOrGet As PostOrGetDelegate = Nothing
    Private Shared m_Logger As Logging.WriteLogDelegate = Nothing
    Public Shared icFavIcon As Drawing.Icon = Nothing

    ''' <summary>
    ''' Instances created without arguments leave the shared callback, icon and logger as an earlier
    ''' call to the other constructor set them.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' A Nothing callback or icon keeps the previous value. The logger, however, is always
    ''' replaced, so passing Nothing turns logging off.
    ''' </summary>
    Public Sub New(ByVal PostOrGetFunction As PostOrGetDelegate, ByVal webFavIcon As Drawing.Icon, ByVal logger As Logging.WriteLogDelegate)
        If PostOrGetFunction IsNot Nothing Then
            udfPostOrGet = PostOrGetFunction
        End If

        If webFavIcon IsNot Nothing Then
            icFavIcon = webFavIcon
        End If

        m_Logger = logger
    End Sub

    Protected Friend Sub WriteLog(sMsg As String, iType As Logging.LOG_TYPE)
        If m_Logger IsNot Nothing Then
            m_Logger(sMsg, iType, Logging.LOG_SOURCE.SYSTEM)
        End If
    End Sub

    Public Overridable Function StartHost(Of TInterface)(
                           Optional ByVal sBaseURL As String = "",
                           Optional iHTTPPort As Integer = 26000,
                           Optional iSSLPort As Integer = -1,
                           Optional basicAuthenticator As UserNamePasswordValidator = Nothing,
                           Optional cert As X509Certificate2 = Nothing) As ServiceHost

        ' "/" is treated as empty so the address ends in a single slash rather than two.
        If String.IsNullOrEmpty(sBaseURL) OrElse sBaseURL = "/" Then
            sBaseURL = ""
        End If

        ' An opened host is closed, and any other earlier host is aborted, before the field is replaced.
        If XPEWebServiceHost IsNot Nothing AndAlso XPEWebServiceHost.State = CommunicationState.Opened Then
            XPEWebServiceHost.Close()
        ElseIf XPEWebServiceHost IsNot Nothing Then
            XPEWebServiceHost.Abort()
        End If

        XPEWebServiceHost = New ServiceHost(GetType(TInterface))

        If iHTTPPort > 0 Then
            Dim basicBinding As New WebHttpBinding(WebHttpSecurityMode.None) With {
                    .ContentTypeMapper = New cRawContentTypeMapper(),
                    .MaxBufferSize = Integer.MaxValue,
                    .MaxReceivedMessageSize = 2147483647
                }
            ' This overrides the None passed to the constructor, so Basic credentials can be
            ' demanded over plain HTTP.
            basicBinding.Security.Mode = WebHttpSecurityMode.TransportCredentialOnly
            If basicAuthenticator IsNot Nothing Then
                basicBinding.Security.Transport.ClientCredentialType = HttpClientCredentialType.Basic
            Else
                basicBinding.Security.Transport.ClientCredentialType = HttpClientCredentialType.None
            End If
            Dim se As ServiceEndpoint = XPEWebServiceHost.AddServiceEndpoint(GetType(TInterface), basicBinding, "http://localhost:" & iHTTPPort & "/" & sBaseURL.TrimStart(New Char() {"/"c}))
            Dim webBehavior = New WebHttpBehavior()
            webBehavior.AutomaticFormatSelectionEnabled = True
            se.Behaviors.Add(webBehavior)
        End If

        ' Throttling is a service behaviour, so these limits cover both endpoints together.
        Dim tb As ServiceThrottlingBehavior = XPEWebServiceHost.Description.Behaviors.Find(Of ServiceThrottlingBehavior)()
        If tb Is Nothing Then
            tb = New ServiceThrottlingBehavior()
            XPEWebServiceHost.Description.Behaviors.Add(tb)
        End If
        tb.MaxConcurrentCalls = 1000
        tb.MaxConcurrentInstances = 1000
        tb.MaxConcurrentSessions = 1000

        If iSSLPort > 0 Then
            Dim basicBinding As New WebHttpBinding(WebHttpSecurityMode.Transport) With {
                    .ContentTypeMapper = New cRawContentTypeMapper(),
                    .MaxReceivedMessageSize = 2147483647
                }
            ' With Transport mode, HTTPS is required whether or not Basic authentication is
            ' requested.
            basicBinding.Security.Mode = WebHttpSecurityMode.Transport
            If basicAuthenticator IsNot Nothing Then
                basicBinding.Security.Transport.ClientCredentialType = HttpClientCredentialType.Basic
            Else
                basicBinding.Security.Transport.ClientCredentialType = HttpClientCredentialType.None
            End If
            Dim se As ServiceEndpoint = XPEWebServiceHost.AddServiceEndpoint(GetType(TInterface), basicBinding, "https://localhost:" & iSSLPort & "/" & sBaseURL.TrimStart(New Char() {"/"c}))
            Dim webBehavior = New WebHttpBehavior()
            webBehavior.AutomaticFormatSelectionEnabled = True
            se.Behaviors.Add(webBehavior)
        End If

        ' The handler only reports the fault, and only in an interactive session; it does not
        ' restart the host.
        AddHandler XPEWebServiceHost.Faulted, AddressOf WebServiceHost_Faulted

        ' Custom mode routes the user name and password from the Basic header to the supplied
        ' validator.
        If basicAuthenticator IsNot Nothing Then
            Dim cred As New ServiceCredentials()
            cred.UserNameAuthentication.UserNamePasswordValidationMode = System.ServiceModel.Security.UserNamePasswordValidationMode.Custom
            cred.UserNameAuthentication.CustomUserNamePasswordValidator = basicAuthenticator
            XPEWebServiceHost.Description.Behaviors.Add(cred)
        End If

        If cert IsNot Nothing Then
            XPEWebServiceHost.Credentials.ServiceCertificate.Certificate = cert
        End If

        Try
            ' On failure the error is logged, the host is aborted and the field is cleared, so the
            ' caller receives Nothing.
            XPEWebServiceHost.Open()
        Catch ex As Exception
            WriteLog("Error in SimpleWebServiceHost: " & modGeneral.GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)

            If Environment.UserInteractive Then
                Console.WriteLine("Error in SimpleWebServiceHost : " & modGeneral.GetExceptionText(ex, 25))
            End If
            XPEWebServiceHost.Abort()
            XPEWebServiceHost = Nothing
        End Try

        If XPEWebServiceHost IsNot Nothing Then
            Dim serviceEndpoints As String = ""
            ' Each endpoint is logged with its address and binding name, one per line.
            For Each endpoint As ServiceEndpoint In XPEWebServiceHost.Description.Endpoints
                serviceEndpoints &= String.Format("{0} ({1})", endpoint.Address.ToString(), endpoint.Binding.Name) & vbNewLine
            Next

            WriteLog("The Simple Web Service is running and is listening on:" & vbNewLine & serviceEndpoints, Logging.LOG_TYPE.INFORMATION)
        End If

        Return XPEWebServiceHost
    End Function

    Public Overridable Sub StopHost()
        If XPEWebServiceHost IsNot Nothing Then
            ' A faulted host cannot close gracefully, so it is aborted instead.
            If XPEWebServiceHost.State = CommunicationState.Faulted Then
                XPEWebServiceHost.Abort()
            Else
                XPEWebServiceHost.Close()
            End If
            XPEWebServiceHost = Nothing
        End If
    End Sub

    Public Overridable Sub WebServiceHost_Faulted(sender As Object, e As EventArgs)
        If Environment.UserInteractive Then
            WriteLog("FAULT in SimpleWebServiceHost ", Logging.LOG_TYPE.ERROR)
            Console.WriteLine("Web Service Host Faulted")
        End If
    End Sub

    ''' <summary>
    ''' The wildcard template captures the whole path below the base address; for example, a POST to
    ''' the base address plus /orders/7 arrives as url "orders/7".
    ''' </summary>
    <OperationContract()>
    <WebInvoke(UriTemplate:="/{*url}", BodyStyle:=WebMessageBodyStyle.Bare, RequestFormat:=WebMessageFormat.Json)>
    Public Overridable Function PostSimpleData(ByVal url As String) As Stream
        If udfPostOrGet IsNot Nothing Then
            Return udfPostOrGet(url)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' A request for /favicon.ico is matched by the literal FavIcon template, which takes
    ''' precedence over this wildcard.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="/{*url}")>
    Public Overridable Function GetSimpleData(ByVal url As String) As Stream
        If udfPostOrGet IsNot Nothing Then
            Return udfPostOrGet(url)
        Else
            Return Nothing
        End If
    End Function

    <OperationContract()>
    <WebGet(UriTemplate:="/favicon.ico")>
    Public Overridable Function FavIcon() As Stream
        ' Without an icon the response has no body.
        If icFavIcon IsNot Nothing Then
            WebOperationContext.Current.OutgoingResponse.ContentType = "image/x-icon"
            Return New MemoryStream(modByteFunctions.ConvertIconToByteArray(icFavIcon))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Receives the path captured by the wildcard and returns the response body; the content type
    ''' is left to the callback.
    ''' </summary>
    Public Delegate Function PostOrGetDelegate(surl As String) As System.IO.Stream

    ''' <summary>
    ''' This function matches PostOrGetDelegate, so it can be passed to the constructor as a default
    ''' callback. It reads the request through the current operation context, so it only works
    ''' inside a service call.
    ''' </summary>
    Public Shared Function PostOrGet(content As String) As System.IO.Stream
        WebOperationContext.Current.OutgoingResponse.ContentType = "text/html"

        Dim nvc As Collections.Specialized.NameValueCollection = WebOperationContext.Current.IncomingRequest.UriTemplateMatch.QueryParameters

        Dim sBody As String = ""
        If Not String.IsNullOrEmpty(System.ServiceModel.OperationContext.Current.RequestContext.RequestMessage.ToString) Then
            ' The raw content mapper lets the body be read as a byte array; it is decoded as
            ' UTF-8.
            Dim check = System.ServiceModel.OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())
            sBody = Encoding.UTF8.GetString(check)
        End If
        If Not String.IsNullOrEmpty(sBody) Then
            sBody = "<br/>Body: " & vbNewLine & System.Net.WebUtility.HtmlEncode(sBody)
        End If

        ' Route, query parameters and body are all HTML-encoded before being placed in the page.
        Dim ret As String = "<html><br/>Route:" & System.Net.WebUtility.HtmlEncode(content) & "<br/>Parameters:" & System.Net.WebUtility.HtmlEncode(nvc.ToString()) & sBody & "</html>"

        If Environment.UserInteractive Then
            Console.WriteLine("Serving HTTP data:" & vbNewLine & ret)
        End If
        Return New MemoryStream(Encoding.UTF8.GetBytes(ret))
    End Function

End Class

''' <summary>
''' The handhelds post form, text, octet-stream and JSON bodies: all but XML reach the callback as they came.
''' </summary>
Public Class cRawContentTypeMapper
    Inherits System.ServiceModel.Channels.WebContentTypeMapper
    ''' <summary>
    ''' The check is case-sensitive. For example, "text/xml" maps to Xml, while "application/json"
    ''' or a missing content type maps to Raw, so JSON arrives unparsed as bytes.
    ''' </summary>
    Public Overrides Function GetMessageFormatForContentType(contentType As String) As System.ServiceModel.Channels.WebContentFormat
        Return If(contentType IsNot Nothing AndAlso contentType.Contains("xml"), System.ServiceModel.Channels.WebContentFormat.Xml, System.ServiceModel.Channels.WebContentFormat.Raw)
    End Function
End Class
