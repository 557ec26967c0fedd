' Checks self-signed certificate creation and the SSL certificate selection dialog against the
' local machine's personal store. Each test gives its certificate a random suffix so the store
' lookups can only match what that test created. The dialog is driven from its Shown event, which
' either accepts the found certificate or closes the form.
Imports System.Security.Cryptography.X509Certificates
Imports Ralvaria.Certificates
Imports Xunit

Public Class CertificateTests

    <Fact>
    Public Sub CreatedCertificateIsStoredWithItsKey()
        ' Subject, hash name and RSA key size go in. The result must hold its private key and
        ' carry an RSA-SHA256 signature.
        Dim cert = CreateSelfSignedCertificate("XPETest" & Guid.NewGuid().ToString("N").Substring(0, 8), "SHA256", 2048)
        Assert.True(cert.HasPrivateKey)
        Assert.Equal("sha256RSA", cert.SignatureAlgorithm.FriendlyName)
        Dim store As New X509Store(StoreName.My, StoreLocation.LocalMachine)
        store.Open(OpenFlags.ReadOnly)
        ' Exactly one match by thumbprint shows the certificate was added to the store, not only
        ' returned.
        Assert.Equal(1, store.Certificates.Find(X509FindType.FindByThumbprint, cert.Thumbprint, False).Count)
        store.Close()
    End Sub

    <Fact>
    Public Sub DialogFindsAndReturnsTheCertificate()
        Dim sName = "XPEDialog" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim cert = CreateSelfSignedCertificate(sName, "SHA512", 2048)
        ' The dialog takes these by reference, so locals are passed to see what it writes back.
        Dim sl = StoreLocation.LocalMachine, sn = StoreName.My
        Dim findType = X509FindType.FindBySubjectName, sValue = sName
        Dim outCert As X509Certificate2 = Nothing
        Dim frm As New frmSetupSSLCertificate
        Dim sInfo As String = ""
        AddHandler frm.Shown, Sub()
                                  sInfo = frm.lblSelectedCertificateInfo.Text
                                  ' Clicking Use Certificate closes the dialog with OK and fills
                                  ' outCert.
                                  frm.btnUseCertificate.PerformClick()
                              End Sub
        Assert.Equal(DialogResult.OK, frm.ShowSetupSSLCertificateDialog(sl, sn, findType, sValue, outCert))
        Assert.StartsWith("Certificate Found!", sInfo)
        Assert.Equal(cert.Thumbprint, outCert.Thumbprint)
        ' A found certificate leaves the find type as the caller gave it.
        Assert.Equal(X509FindType.FindBySubjectName, findType)
    End Sub

    <Fact>
    Public Sub DialogWithNoMatchKeepsTheCallersValues()
        Dim sl = StoreLocation.LocalMachine, sn = StoreName.My
        ' "00" matches no thumbprint, so nothing is found and Use Certificate must be disabled
        ' when the form shows.
        Dim findType = X509FindType.FindByThumbprint, sValue = "00"
        Dim outCert As X509Certificate2 = Nothing
        Dim frm As New frmSetupSSLCertificate
        Dim bUseEnabled As Boolean = True
        AddHandler frm.Shown, Sub()
                                  bUseEnabled = frm.btnUseCertificate.Enabled
                                  ' Closing without a button returns Cancel, and the caller's
                                  ' by-reference values must come back unchanged.
                                  frm.Close()
                              End Sub
        Assert.Equal(DialogResult.Cancel, frm.ShowSetupSSLCertificateDialog(sl, sn, findType, sValue, outCert))
        Assert.False(bUseEnabled)
        Assert.Null(outCert)
        Assert.Equal("00", sValue)
    End Sub

End Class
