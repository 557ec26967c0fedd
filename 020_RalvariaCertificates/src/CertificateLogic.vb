' Generates an RSA key pair with BouncyCastle and builds a self-signed server-authentication
' certificate from it. The certificate and private key are packed into an in-memory PKCS#12 blob
' with an empty password. That blob is reloaded as an X509Certificate2 so Windows imports the key
' along with the certificate. The certificate is then added to the local machine's personal store
' and returned.
Imports System.Security.Cryptography.X509Certificates
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509

Public Module CertificateLogic

    ''' <summary>
    ''' Makes a self-signed RSA certificate "CN=sName" signed with sHashAlgorithm ("SHA256", "SHA512"),
    ''' puts it with its private key into LocalMachine\My and returns it.
    ''' </summary>
    Public Function CreateSelfSignedCertificate(sName As String, sHashAlgorithm As String, iKeySize As Integer) As X509Certificate2
        Dim rnd As New SecureRandom()
        Dim keyGen As New RsaKeyPairGenerator()
        keyGen.Init(New KeyGenerationParameters(rnd, iKeySize))
        Dim keys As AsymmetricCipherKeyPair = keyGen.GenerateKeyPair()

        Dim subject As New X509Name("CN=" & sName)
        Dim gen As New X509V3CertificateGenerator()
        ' The serial is a random 120-bit probable prime, which keeps it positive.
        gen.SetSerialNumber(BigInteger.ProbablePrime(120, rnd))
        gen.SetIssuerDN(subject)
        gen.SetSubjectDN(subject)
        ' Backdating by a day lets a machine whose clock runs slightly behind still treat the
        ' certificate as valid.
        gen.SetNotBefore(Date.UtcNow.AddDays(-1))
        gen.SetNotAfter(Date.UtcNow.AddYears(10))
        gen.SetPublicKey(keys.Public)
        gen.AddExtension(X509Extensions.ExtendedKeyUsage, False, New ExtendedKeyUsage(KeyPurposeID.IdKPServerAuth))
        ' The algorithm name is built from sHashAlgorithm, so "SHA256" gives "SHA256WITHRSA".
        Dim bcCert As Org.BouncyCastle.X509.X509Certificate = gen.Generate(New Asn1SignatureFactory(sHashAlgorithm & "WITHRSA", keys.Private, rnd))

        Dim pkcs As Pkcs12Store = New Pkcs12StoreBuilder().Build()
        pkcs.SetKeyEntry(sName, New AsymmetricKeyEntry(keys.Private), {New X509CertificateEntry(bcCert)})
        Dim pfx As New System.IO.MemoryStream()
        pkcs.Save(pfx, New Char() {}, rnd)

        ' The empty password matches the one used by Save above. MachineKeySet and PersistKeySet
        ' keep the private key in a machine key container, so the stored certificate still has its
        ' key after this process ends.
        Dim cert As New X509Certificate2(pfx.ToArray(), "", X509KeyStorageFlags.Exportable Or X509KeyStorageFlags.PersistKeySet Or X509KeyStorageFlags.MachineKeySet)
        Dim store As New X509Store(StoreName.My, StoreLocation.LocalMachine)
        store.Open(OpenFlags.ReadWrite)
        Try
            store.Add(cert)
        Finally
            ' The store is closed even when Add throws.
            store.Close()
        End Try
        Return cert
    End Function

End Module
