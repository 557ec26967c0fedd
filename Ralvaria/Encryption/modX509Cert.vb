' Formats a certificate as four labelled lines for display; a missing certificate gives an empty
' string.
Imports System.Security.Cryptography.X509Certificates

Namespace Encryption

    Public Module modX509Cert
        ''' <summary>The certificate's subject, issuer, thumbprint and validity, one per line.</summary>
        Public Function PrintCertInfo(cert As X509Certificate2) As String
            If cert Is Nothing Then Return ""
            ' NotBefore and NotAfter are in local time, and only the date part is printed.
            Return "Subject: " & cert.Subject & vbCrLf & "Issuer: " & cert.Issuer & vbCrLf & "Thumbprint: " & cert.Thumbprint & vbCrLf &
                   "Valid: " & cert.NotBefore.ToString("yyyy-MM-dd") & " to " & cert.NotAfter.ToString("yyyy-MM-dd")
        End Function
    End Module

End Namespace
