' Sends one HTML e-mail through System.Net.Mail's SmtpClient, using connection settings held in a
' MailBee SmtpServer object. SmtpDefaultInfo builds that object, and MailBeeLists supplies the
' option arrays and an address check. cSendMailThreaded builds the MailMessage once in its
' constructor, then SendMail runs Send, either inline or on a background thread. Send tries
' delivery with SSL, and retries once without it when STARTTLS is only optional. It then disposes
' the message, optionally deletes the attached files, and reports through Completed, Succeeded and
' ErrorString.
Imports System.Net
Imports System.Net.Mail
Imports System.Threading
Imports MailBee
Imports MailBee.Security
Imports MailBee.SmtpMail

Namespace Email

    ''' <summary>The option lists shown in the mail settings, and the address check.</summary>
    Public Module MailBeeLists
        ''' <summary>
        ''' Each array holds a fixed subset of its enum's values, in the order written here.
        ''' </summary>
        Public ReadOnly authenticationMethodsArray As AuthenticationMethods() = {AuthenticationMethods.None, AuthenticationMethods.Auto, AuthenticationMethods.SaslLogin, AuthenticationMethods.SaslPlain, AuthenticationMethods.SaslCramMD5, AuthenticationMethods.SaslNtlm}
        Public ReadOnly authenticationOptionsArray As AuthenticationOptions() = {AuthenticationOptions.None, AuthenticationOptions.PreferSimpleMethods}
        Public ReadOnly sslStartupModesArray As SslStartupMode() = {SslStartupMode.UseStartTlsIfSupported, SslStartupMode.UseStartTls, SslStartupMode.OnConnect, SslStartupMode.Manual}
        Public ReadOnly securityProtocolArray As SecurityProtocol() = {SecurityProtocol.Auto, SecurityProtocol.Tls12}

        Public Function EmailAddressCheck(sAddress As String) As Boolean
            If String.IsNullOrWhiteSpace(sAddress) Then Return False
            Try
                Return New MailAddress(sAddress.Trim()).Address = sAddress.Trim()
            Catch ex As FormatException
                Return False
            End Try
        End Function
    End Module

    Public Module SmtpDefaultInfo
        ''' <summary>
        ''' The ByRef parameter is replaced with a new SmtpServer, so the caller's variable receives
        ''' it, and every setting is taken from the arguments as given.
        ''' </summary>
        Public Sub SmtpBuildDefaultServer(ByRef server As SmtpServer, sName As String, iPort As Integer, sAccount As String, sPassword As String, eAuth As AuthenticationMethods, eAuthOptions As AuthenticationOptions, eSsl As SslStartupMode, eProtocol As SecurityProtocol, sDomain As String, iTimeoutMs As Integer)
            server = New SmtpServer With {.Name = sName, .Port = iPort, .AccountName = sAccount, .Password = sPassword, .AuthMethods = eAuth, .AuthOptions = eAuthOptions,
                                          .SslMode = eSsl, .SslProtocol = eProtocol, .Domain = sDomain, .Timeout = iTimeoutMs}
        End Sub
    End Module

    ''' <summary>Sends one e-mail (HTML body, recipients separated by ";" or ",") through System.Net.Mail, optionally on its own thread.</summary>
    Public Class cSendMailThreaded
        Private ReadOnly m_server As SmtpServer
        Private ReadOnly m_msg As MailMessage

        ''' <summary>
        ''' Send sets all three properties. Completed turns True last, after cleanup, so a caller
        ''' that does not wait must see Completed before reading Succeeded or ErrorString.
        ''' </summary>
        Public Property Completed As Boolean = False
        Public Property Succeeded As Boolean = False
        Public Property ErrorString As String = ""

        Public Sub New(server As SmtpServer, sFrom As String, sTo As String, sSubject As String, sBody As String, Optional iTimeoutMs As Integer = -1, Optional lstAttachments As List(Of String) = Nothing, Optional bDeleteAttachments As Boolean = False, Optional sCC As String = "")
            m_server = server
            ' Only a positive timeout overrides the server's own Timeout; the default of -1 keeps
            ' it.
            If iTimeoutMs > 0 Then m_server.Timeout = iTimeoutMs
            ' A malformed sFrom throws here in the constructor, so the error reaches the caller
            ' rather than ErrorString.
            m_msg = New MailMessage With {.From = New MailAddress(sFrom), .Subject = sSubject, .Body = sBody, .IsBodyHtml = True}
            m_msg.To.Add(sTo.Replace(";", ","))
            ' A Nothing sCC compares equal to "" in VB, so no CC is added.
            If sCC <> "" Then m_msg.CC.Add(sCC.Replace(";", ","))
            m_bDeleteAttachments = bDeleteAttachments
            If lstAttachments IsNot Nothing Then
                For Each sFile As String In lstAttachments
                    ' Each attachment keeps a file stream on its file; Send later reads the paths
                    ' back from those streams in order to delete them.
                    m_msg.Attachments.Add(New Attachment(sFile))
                Next
            End If
        End Sub

        Private ReadOnly m_bDeleteAttachments As Boolean

        ''' <summary>Sends on this thread when bWait, else on a new one; Completed, Succeeded and ErrorString tell the outcome.</summary>
        Public Sub SendMail(bWait As Boolean)
            If bWait Then
                Send()
            Else
                ' IsBackground lets the process exit while a send is still running.
                Dim t As New Thread(AddressOf Send) With {.IsBackground = True}
                t.Start()
            End If
        End Sub

        Private Sub Send()
            Try
                Try
                    ' Every mode except Manual tries SSL first.
                    Deliver(m_server.SslMode <> SslStartupMode.Manual)
                Catch ex As SmtpException When m_server.SslMode = SslStartupMode.UseStartTlsIfSupported
                    Deliver(False)
                End Try
                Succeeded = True
                ErrorString = "E-mail sent."
            Catch ex As Exception
                ' Succeeded stays False; the inner exception's message is appended when there is
                ' one.
                ErrorString = "Error sending e-mail: " & ex.Message & If(ex.InnerException Is Nothing, "", " " & ex.InnerException.Message)
            Finally
                ' The paths are collected before Dispose closes the attachment streams, which must
                ' happen before the files can be deleted. Streams that are not FileStreams are
                ' skipped.
                Dim lstFiles = m_msg.Attachments.Select(Function(a) a.ContentStream).OfType(Of IO.FileStream).Select(Function(fs) fs.Name).ToList()
                m_msg.Dispose()
                ' Deletion runs whether or not delivery succeeded.
                If m_bDeleteAttachments Then lstFiles.ForEach(Sub(f) IO.File.Delete(f))
                Completed = True
            End Try
        End Sub

        ''' <summary>
        ''' Each attempt uses a new SmtpClient, disposed by Using.
        ''' </summary>
        Private Sub Deliver(bSsl As Boolean)
            Using client As New SmtpClient(m_server.Name, m_server.Port)
                client.EnableSsl = bSsl
                client.Timeout = m_server.Timeout
                ' Credentials are sent only when an auth method is set and an account is given.
                ' Every method other than None leads to the same NetworkCredential.
                If m_server.AuthMethods <> AuthenticationMethods.None AndAlso m_server.AccountName <> "" Then
                    client.Credentials = New NetworkCredential(m_server.AccountName, m_server.Password, m_server.Domain)
                End If
                client.Send(m_msg)
            End Using
        End Sub
    End Class

End Namespace
