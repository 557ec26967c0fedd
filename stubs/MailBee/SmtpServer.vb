' Stands in for the MailBee.NET mail library's SMTP server settings and option enums (the commercial library
' cannot be had). Only the settings the program stores are kept; Ralvaria.Email sends with System.Net.Mail.
Namespace Global.MailBee

    Public Enum AuthenticationMethods
        None = 0
        Auto = 1
        SaslLogin = 2
        SaslPlain = 3
        SaslCramMD5 = 4
        SaslNtlm = 5
    End Enum

    Public Enum AuthenticationOptions
        None = 0
        PreferSimpleMethods = 1
    End Enum

End Namespace

Namespace Global.MailBee.Security

    Public Enum SslStartupMode
        OnConnect = 0
        UseStartTls = 1
        UseStartTlsIfSupported = 2
        Manual = 3
    End Enum

    Public Enum SecurityProtocol
        Auto = 0
        Tls12 = 1
    End Enum

End Namespace

Namespace Global.MailBee.SmtpMail

    Public Class SmtpServer
        Public Property Name As String = ""
        Public Property Port As Integer = 25
        Public Property AccountName As String = ""
        Public Property Password As String = ""
        Public Property AuthMethods As AuthenticationMethods = AuthenticationMethods.None
        Public Property AuthOptions As AuthenticationOptions = AuthenticationOptions.None
        Public Property SslMode As Security.SslStartupMode = Security.SslStartupMode.Manual
        Public Property SslProtocol As Security.SecurityProtocol = Security.SecurityProtocol.Auto
        Public Property Domain As String = ""
        Public Property Timeout As Integer = 10000
    End Class

End Namespace
